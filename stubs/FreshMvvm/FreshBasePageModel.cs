// Stand-in for FreshMvvm's FreshBasePageModel (the FreshMvvm package is not served here), written from
// the app's page models: the life-cycle hooks (Init / ReverseInit / ViewIsAppearing /
// ViewIsDisappearing), RaisePropertyChanged and the CoreMethods a page model navigates with.
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Xamarin.Forms;

namespace FreshMvvm
{
	public class FreshBasePageModel : INotifyPropertyChanged
	{
		#region Fields
		private Page m_pgCurrentPage;
		private IPageModelCoreMethods m_ipcCoreMethods;
		#endregion

		#region Events
		public event PropertyChangedEventHandler PropertyChanged;
		#endregion

		#region Properties
		/// <summary>
		/// The page this page model is bound to (set when the resolver pairs them).
		/// </summary>
		public Page CurrentPage
		{
			get { return m_pgCurrentPage; }
			set { m_pgCurrentPage = value; }
		}

		/// <summary>
		/// The page model that pushed this one; PopPageModel with data hands the data to its ReverseInit.
		/// </summary>
		public FreshBasePageModel PreviousPageModel { get; set; }

		/// <summary>
		/// Name of the navigation container (IFreshNavigationService in FreshIOC) this page lives in.
		/// </summary>
		public string CurrentNavigationServiceName { get; set; } = Constants.DefaultNavigationServiceName;

		/// <summary>
		/// True when the page was pushed modally.
		/// </summary>
		public bool IsModal { get; set; }

		/// <summary>
		/// Set by the resolver; a page model built without it navigates from the application's main page.
		/// </summary>
		public IPageModelCoreMethods CoreMethods
		{
			get { return m_ipcCoreMethods ?? (m_ipcCoreMethods = new PageModelCoreMethods(CurrentPage, this)); }
			set { m_ipcCoreMethods = value; }
		}
		#endregion

		#region Life cycle
		/// <summary>
		/// Called once, after the page was created and bound, with the data given to PushPageModel.
		/// </summary>
		public virtual void Init(object initData)
		{
		}

		/// <summary>
		/// Called on the page model below when the page above is popped with data.
		/// </summary>
		public virtual void ReverseInit(object returnedData)
		{
		}

		protected virtual void ViewIsAppearing(object sender, EventArgs e)
		{
		}

		protected virtual void ViewIsDisappearing(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Hooks the page's Appearing / Disappearing events to this page model's ViewIsAppearing /
		/// ViewIsDisappearing.
		/// </summary>
		internal void WireEvents(Page pgPage)
		{
			pgPage.Appearing += (sender, e) => ViewIsAppearing(sender, e);
			pgPage.Disappearing += (sender, e) => ViewIsDisappearing(sender, e);
		}
		#endregion

		#region Property changed
		protected void RaisePropertyChanged([CallerMemberName] string propertyName = null)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion
	}
}
