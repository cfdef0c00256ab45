/*
 * Tells FreshMvvm which page type name belongs to a page model type.
 */
using System;
using FreshMvvm;

namespace Valtatia.PCS.Mobile
{
    public class MyFreshPageModelMapper : IFreshPageModelMapper
    {
        public string GetPageTypeName(Type pageModelType)
        {
            // For example, X.ViewModels.LoginPageModel becomes X.Views.LoginPage, and every match
            // in the whole name is replaced.
            return pageModelType.AssemblyQualifiedName.Replace("ViewModels", "Views").Replace("PageModel", "Page").Replace("ViewModel", "Page");
        }
    }
}
