// Temporary bridge for the data-side build (issue 10) while the screens are out of the build.
// It holds only what the data files need from parts that the screens issue (11) brings in:
//  - App.Database (written in App.xaml.cs, which needs the screens; App.2.xaml.cs holds the field),
//  - the namespaces Valtatia.PCS.Mobile.ViewModels / .Views that some data files import.
// Remove this file from the build (see ValtatiaPCSMobile.csproj) once those are built.
using Valtatia.PCS.Mobile.Databases.SQLite;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile
{
	public partial class App
	{
		public static PCSDatabase Database => m_database;
	}
}

namespace Valtatia.PCS.Mobile.ViewModels
{
}

namespace Valtatia.PCS.Mobile.Views
{
}
