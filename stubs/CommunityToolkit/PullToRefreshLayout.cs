// Stand-in for Xamarin.CommunityToolkit's PullToRefreshLayout (the package is not served here), written
// from the app's XAML (RefreshCommand, IsRefreshing, RefreshColor around a grid): a plain
// Xamarin.Forms RefreshView whose pull runs RefreshCommand.
// Compiled once this project references Xamarin.Forms and defines XAMARIN_FORMS (see its csproj).
#if XAMARIN_FORMS
using System.Windows.Input;
using Xamarin.Forms;

namespace Xamarin.CommunityToolkit.UI.Views
{
	public class PullToRefreshLayout : RefreshView
	{
		public static readonly BindableProperty RefreshCommandProperty = BindableProperty.Create(nameof(RefreshCommand), typeof(ICommand), typeof(PullToRefreshLayout), null, propertyChanged: (b, o, n) => ((RefreshView)b).Command = (ICommand)n);

		public ICommand RefreshCommand
		{
			get { return (ICommand)GetValue(RefreshCommandProperty); }
			set { SetValue(RefreshCommandProperty, value); }
		}
	}
}
#endif
