/*
 * View model for a log list page. Init loads the stored log rows from App.Database into Logs.
 * ClearCommand deletes them from the database and then empties the bound list. PromptLog shows one
 * row's message in an alert.
 */
using System;
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Log
{
    public class LogPageModel : ViewModels.BasePageModel
    {
        ObservableRangeCollection<Databases.Models.Logs> m_ocLogs = new ObservableRangeCollection<Databases.Models.Logs>();
        public ObservableRangeCollection<Databases.Models.Logs> Logs
        {
            get => m_ocLogs;
            set
            {
                m_ocLogs = value;
                RaisePropertyChanged(nameof(Logs));
            }
        }

        public Command ClearCommand { get; }
        public Command TestCrashCommand { get; }

        public LogPageModel()
        {
            ClearCommand = new Command(Clear);
            TestCrashCommand = new Command(TestCrash);
        }

        void TestCrash()
        {
            // Throws a plain Exception whenever TestCrashCommand runs, and nothing here catches
            // it.
            throw new Exception();
        }
        async void Clear()
        {
            await App.Database.DeleteAllLogs();
            // The list is emptied only after the database delete finishes. If the delete throws,
            // this async void method ends before the list is cleared.
            Logs.Clear();
        }

        public async override void Init(object initData)
        {
            base.Init(initData);

            try
            {
                List<Databases.Models.Logs> result = await App.Database.GetLogs();

                // Assigning a new collection through the setter raises change notification, so
                // bindings pick up the new instance.
                Logs = new ObservableRangeCollection<Databases.Models.Logs>(result);
             }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured!", true);
            }
        }


        public async void PromptLog(Logs lLog)
        {
            await Alert("Log", lLog.Message(), "Ok");
        }


    }
}
