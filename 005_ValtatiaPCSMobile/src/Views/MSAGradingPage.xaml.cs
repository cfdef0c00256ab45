/*
 * Collects grading inputs on a scanner page and, for each one, runs a view-model check, marks the
 * control valid or in error, and then moves along the input sequence. Every handler first gives
 * the view model the page's ContentPanel as MainGrid if it has none yet, then calls the matching
 * Verify method. On failure the handler marks the sender with SetCurrentControlError and returns,
 * so GetNextControl runs only after a passing check. All handlers share a single view model,
 * reached only through BindingContext.
 */
using Valtatia.PCS.Mobile.Models;
using Syncfusion.XForms.Buttons;
using Syncfusion.XForms.ComboBox;
using System;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class MSAGradingPage : BaseScannerPage
    {
        /// <summary>
        /// InitializeComponent builds the XAML controls, including ContentPanel and entryMC, that
        /// the handlers below use. This constructor does not set BindingContext, so it must be
        /// supplied elsewhere before any handler runs.
        /// </summary>
        public MSAGradingPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Casts BindingContext on every read. A BindingContext of another type throws
        /// InvalidCastException, and a null one makes the first member access in any handler throw
        /// NullReferenceException.
        /// </summary>
        public ViewModels.MSAGradingPageModel ViewModel { get => (ViewModels.MSAGradingPageModel)BindingContext; }


        /// <summary>
        /// Advances without any validation or SetCurrentControl call, so the view model's current
        /// control is whatever an earlier handler last set.
        /// </summary>
        private void Check_Complete(object sender, FocusEventArgs e)
        {
            // Lazy assignment: whichever event fires first supplies the grid, and later calls see
            // it set and skip it. Because this comes before every view-model call, no handler
            // reaches the view model with MainGrid unset.
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            ViewModel.GetNextControl();
        }

        /// <summary>
        /// The checkbox state change has no verifier. It records the sender as current and advances
        /// at once, whatever the new state is.
        /// </summary>
        private void ChckFatDist_StateChanged(object sender, StateChangedEventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            ViewModel.SetCurrentControl(sender);

            ViewModel.GetNextControl();
        }

        private void Control_Focused(object sender, FocusEventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            ViewModel.SetCurrentControl(sender);            
            // Focus runs the same error-marking call that the validators use on failure. Only a
            // passing Verify in a later handler calls SetCurrentControlValid for that control.
            ViewModel.SetCurrentControlError(sender);
        }

        /// <summary>
        /// OSS is checked from four handlers: this one, PkrOSS_Completed,
        /// PkrOSS_SelectedIndexChanged and EntryOSS_Completed. All of them use VerifyOSS, so a
        /// change to that rule affects each path.
        /// </summary>
        private void PkrOSS_Unfocused(object sender, FocusEventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            // The verifier takes no argument, and sender is used only for the marking calls that
            // follow.
            if (!ViewModel.VerifyOSS())
            {
                ViewModel.SetCurrentControlError(sender);
                // Returning here means GetNextControl is not called for a failing field.
                return;
            }

            // The valid marking is applied to sender before GetNextControl, so the field's state
            // is updated before the view model moves on.
            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        /// <summary>
        /// MC likewise has four entry points: PkrMC_Unfocused, PkrMC_Completed,
        /// PkrMC_SelectedIndexChanged and EntryMC_Completed. All of them use VerifyMC.
        /// </summary>
        private void PkrMC_Unfocused(object sender, FocusEventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyMC())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }        

        /// <summary>
        /// Unlike ChckFatDist_StateChanged and Control_Focused, the Completed and Unfocused
        /// handlers never call SetCurrentControl. They pass sender straight to the marking calls.
        /// </summary>
        private void EntryKillNumber_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyKillNumber())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryDNA_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyDNA())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryHump_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyHumpHeight())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryEMA_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyEMA())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        /// <summary>
        /// This repeats the check done on Unfocused. If both events fire for one edit, a passing
        /// value reaches GetNextControl twice.
        /// </summary>
        private void PkrOSS_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyOSS())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryAUSMB_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyAUSMB())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryMSAMB_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyMSAMB())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void PkrMC_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyMC())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryFC_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyFC())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryHidePD_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyHidePD())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryRibFat_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;
            
            if (!ViewModel.VerifyRibFat())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryRib_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyRib())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        /// <summary>
        /// Handler and verifier names differ here: Grade pairs with VerifyGradeCode, just as Hump
        /// pairs with VerifyHumpHeight and Temp with VerifyLoinTemp. Search by verifier when
        /// tracing a field.
        /// </summary>
        private void EntryGrade_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyGradeCode())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryPHU_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyPHU())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryTemp_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyLoinTemp())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryFailMisc_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyFailMisc())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        /// <summary>
        /// No verifier runs for PBR. Every completion marks the field valid and advances, whatever
        /// the text.
        /// </summary>
        private void EntryPBR_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }

        /// <summary>
        /// A picker selection change runs the same check-and-advance as completion, so choosing a
        /// value moves on without waiting for a Completed event.
        /// </summary>
        private void PkrMC_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyMC())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }

        private void PkrOSS_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyOSS())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
          
        private void EntryMC_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyMC())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        private void EntryOSS_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid is null)
                ViewModel.MainGrid = ContentPanel;

            if (!ViewModel.VerifyOSS())
            {
                ViewModel.SetCurrentControlError(sender);
                return;
            }

            ViewModel.SetCurrentControlValid(sender);
            ViewModel.GetNextControl();
        }
        
        /// <summary>
        /// This handler only normalises case. It calls neither Verify nor GetNextControl, so MC is
        /// validated through EntryMC_Completed and the picker handlers.
        /// </summary>
        private void EntryMC_Unfocused(object sender, EventArgs e)
        {
            // The null-conditional keeps a null Text as null instead of throwing; for example,
            // "ab1" becomes "AB1". ToUpper without arguments uses the current culture's casing
            // rules.
            entryMC.Text = entryMC.Text?.ToUpper();
        }
    }
}
