/*
 * A page and its page model let the user pick one of a supplier's order templates. Init takes the
 * supplier code as navigation data, loads that supplier's template names from the app database
 * into OrderTemplateNames, then runs Search to fill SearchNames. Search narrows that loaded list
 * by SearchText without reloading. Select pops this page model, passing SelectedTemplate as the
 * result. Cancel pops with no result. Select and Cancel each disable their own command while the
 * pop runs.
 */
using Valtatia.Common;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Orders
{
    public partial class OrderTemplatesPage : BasePage
    {
        public OrderTemplatesPage()
        {
            InitializeComponent();
        }
    }

    public class OrderTemplatesPageModel : BasePageModel
    {
        private string m_strSearchText = string.Empty;
        public string SearchText
        {
            set
            {
                m_strSearchText = value;
                RaisePropertyChanged(nameof(SearchText));
            }
            get
            {
                return m_strSearchText;
            }
        }

        private string m_strSupplierCode = string.Empty;
        public string SupplierCode
        {
            set
            {
                m_strSupplierCode = value;
                RaisePropertyChanged(nameof(SupplierCode));
            }
            get
            {
                return m_strSupplierCode;
            }
        }

        private List<Databases.Models.OrderTemplateName> m_lstOrderTemplateNames = new List<Databases.Models.OrderTemplateName>();
        public List<Databases.Models.OrderTemplateName> OrderTemplateNames
        {
            set
            {
                m_lstOrderTemplateNames = value;
                RaisePropertyChanged(nameof(OrderTemplateNames));
            }
            get
            {
                return m_lstOrderTemplateNames;
            }
        }

        /// <summary>
        /// Select passes this back unchanged, so the result is null if no template was picked.
        /// </summary>
        Databases.Models.OrderTemplateName m_strSelectedTemplate;

        public Databases.Models.OrderTemplateName SelectedTemplate
        {
            set
            {
                m_strSelectedTemplate = value;
                RaisePropertyChanged(nameof(SelectedTemplate));
            }
            get
            {
                return m_strSelectedTemplate;
            }
        }

        private List<Databases.Models.OrderTemplateName> m_lstSearchNames = new List<Databases.Models.OrderTemplateName>();
        public List<Databases.Models.OrderTemplateName> SearchNames
        {
            set
            {
                m_lstSearchNames = value;
                RaisePropertyChanged(nameof(SearchNames));
            }
            get
            {
                return m_lstSearchNames;
            }
        }

        public Command SearchCommand { get; }
        private async void Search()
        {
            await ScreenLoading("Loading...");
            try
            {
                // With blank text, SearchNames becomes the same list instance as
                // OrderTemplateNames, not a filtered copy.
                if (string.IsNullOrWhiteSpace(SearchText))
                {
                    SearchNames = OrderTemplateNames;
                }
                else
                {
                    // Both sides are upper-cased, so the match ignores case: SearchText "mon"
                    // matches a template named "Monday Order". A null TemplateName throws here,
                    // and the catch block passes the error to ManageExceptions.
                    SearchNames = OrderTemplateNames.Where(i => i.TemplateName.ToUpper().Contains(SearchText.ToUpper())).ToList();

                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Read by SelectCommand's can-execute predicate. It is cleared while a pop is in progress,
        /// so a second tap cannot start another pop.
        /// </summary>
        private bool m_blnSelectCommandCanExecute = true;

        public Command SelectCommand { get; }
        private async void Select()
        {
            // The flag is cleared and the change raised before the first await, so the command is
            // disabled before any loading screen or navigation begins.
            m_blnSelectCommandCanExecute = false;
            SelectCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");

            try
            {
                await CoreMethods.PopPageModel(SelectedTemplate);
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
            finally
            {
                ScreenFinished();

                // This runs in finally, so the command is enabled again even if the pop failed.
                m_blnSelectCommandCanExecute = true;
                SelectCommand.ChangeCanExecute();
            }
        }

        private bool m_blnCancelCommandCanExecute = true;

        public Command CancelCommand { get; }
        /// <summary>
        /// Same guard pattern as Select, but it pops without returning a template.
        /// </summary>
        private async void Cancel()
        {
            m_blnCancelCommandCanExecute = false;
            CancelCommand.ChangeCanExecute();
            await ScreenLoading("Loading...");

            try
            {
                await CoreMethods.PopPageModel();
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
            finally
            {
                ScreenFinished();

                m_blnCancelCommandCanExecute = true;
                CancelCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// If initData is null, nothing is loaded and both lists stay empty. Otherwise the supplier
        /// code is whatever initData.ToString() returns.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                if (initData != null)
                {
                    SupplierCode = initData.ToString();
                    OrderTemplateNames = App.Database.GetOrderTemplateNames(SupplierCode);
                    // Search is async void, so Init does not wait for the filtering to finish.
                    // Errors in Search go through Search's own handler, not this catch.
                    Search();
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e);
            }
        }

        public OrderTemplatesPageModel()
        {
            // SearchCommand has no can-execute predicate, so it can always run, even while a
            // search is already in progress.
            SearchCommand = new Command(Search);
            SelectCommand = new Command(Select, () => m_blnSelectCommandCanExecute);
            CancelCommand = new Command(Cancel, () => m_blnCancelCommandCanExecute);
        }
    }
}
