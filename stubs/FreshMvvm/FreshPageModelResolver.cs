// Stand-in for FreshMvvm's FreshPageModelResolver and IFreshPageModelMapper (the FreshMvvm package is
// not served here), written from the app's MyFreshPageModelMapper: the mapper turns a page model
// type into its page's type name; the resolver builds the page, pairs it with its page model
// (BindingContext, CurrentPage, CoreMethods, Appearing / Disappearing) and calls Init.
using System;
using Xamarin.Forms;

namespace FreshMvvm
{
	public interface IFreshPageModelMapper
	{
		string GetPageTypeName(Type pageModelType);
	}

	public static class FreshPageModelResolver
	{
		public static IFreshPageModelMapper PageModelMapper { get; set; }

		public static Page ResolvePageModel<T>() where T : FreshBasePageModel
		{
			return ResolvePageModel<T>(null);
		}

		public static Page ResolvePageModel<T>(object initData) where T : FreshBasePageModel
		{
			return ResolvePageModel(typeof(T), initData);
		}

		public static Page ResolvePageModel(Type type, object data)
		{
			return ResolvePageModel(type, data, null, null, false);
		}

		internal static Page ResolvePageModel<T>(object data, FreshBasePageModel fbpPrevious, string strNavigationServiceName, bool blnModal) where T : FreshBasePageModel
		{
			return ResolvePageModel(typeof(T), data, fbpPrevious, strNavigationServiceName, blnModal);
		}

		/// <summary>
		/// Builds the page of the page model type. A page whose constructor already set a page model of
		/// that type as its BindingContext keeps it; otherwise the page model comes from FreshIOC.
		/// </summary>
		private static Page ResolvePageModel(Type typPageModel, object data, FreshBasePageModel fbpPrevious, string strNavigationServiceName, bool blnModal)
		{
			if (PageModelMapper == null)
			{
				throw new InvalidOperationException("FreshPageModelResolver.PageModelMapper is not set.");
			}
			string strPageTypeName = PageModelMapper.GetPageTypeName(typPageModel);
			Type typPage = Type.GetType(strPageTypeName);
			if (typPage == null)
			{
				throw new InvalidOperationException(strPageTypeName + " not found (page of " + typPageModel.FullName + ").");
			}

			Page pgPage = (Page)Activator.CreateInstance(typPage);
			FreshBasePageModel fbpModel = pgPage.BindingContext as FreshBasePageModel;
			if (fbpModel == null || !typPageModel.IsInstanceOfType(fbpModel))
			{
				fbpModel = (FreshBasePageModel)((FreshSimpleContainer)FreshIOC.Container).Resolve(typPageModel);
			}

			fbpModel.PreviousPageModel = fbpPrevious;
			fbpModel.IsModal = blnModal;
			if (strNavigationServiceName != null)
			{
				fbpModel.CurrentNavigationServiceName = strNavigationServiceName;
			}
			fbpModel.CurrentPage = pgPage;
			fbpModel.CoreMethods = new PageModelCoreMethods(pgPage, fbpModel);
			fbpModel.WireEvents(pgPage);
			pgPage.BindingContext = fbpModel;
			fbpModel.Init(data);
			return pgPage;
		}

	}
}
