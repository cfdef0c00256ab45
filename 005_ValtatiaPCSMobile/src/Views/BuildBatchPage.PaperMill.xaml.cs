/*
 * Drives the paper-mill variant of the build batch page by switching status indicators, fiber-mix
 * panels and the Add Further button from the page model and two application properties, "MillCode"
 * and "IsFiberTypeVirginSelect". The constructor shows the mill-specific "No" indicator, and the
 * base scanner page hands each barcode to ProcessScan. ProcessScan first lets the model process
 * the scan, then reads the page model and those properties to set visibility, the Add Further
 * button and two flags that Further_Tapped later uses to lay out the further-details stacks.
 * OnBindingContextChanged must run before the other members, since it assigns the PageModel that
 * BuildBatchModel casts. btnAddFurther_Clicked removes the virgin flag, so the next scan takes the
 * path where the key is absent.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.SfDataGrid.XForms;
using Syncfusion.XForms.PopupLayout;
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    /// <summary>
    /// This class defines the behaviour of the build 
    /// batch page
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BuildBatchPage : BaseScannerPage
    {
        /// <summary>
        /// This method returns the bulidbatch model that is
        /// used to store the value of the page
        /// </summary>
        public BuildBatchPageModel BuildBatchModel => (BuildBatchPageModel)PageModel;

        /// <summary>
        /// This method sets the sizedescription label value of the page
        /// </summary>
        private void SetSize()
        {
            // Null-conditional access leaves the label text null when no size or quality region is
            // selected, rather than throwing.
            lblSize.Text = BuildBatchModel.Size?.Description;
            lblQualRegion.Text = BuildBatchModel.SelectedQualityRegion?.Description;
        }

        /// <summary>
        /// Sets up row templates, mill-specific indicators and swipe reset; InitializeComponent
        /// must run before the named XAML elements are touched.
        /// </summary>
        public BuildBatchPage()
        {
            DataTemplate LoadDataTemplate()
            {
                return new DataTemplate(() =>
                {
                    var deleteTap = new TapGestureRecognizer();
                    // The command and its parameter both bind through the list's BindingContext,
                    // so a tap on the red delete cell runs the page model's DeleteCommand with
                    // that same binding context as the argument.
                    deleteTap.SetBinding(TapGestureRecognizer.CommandProperty,
                        new Binding("BindingContext.DeleteCommand", source: lstBatchDetails));
                    deleteTap.SetBinding(TapGestureRecognizer.CommandParameterProperty,
                        new Binding("BindingContext", source: lstBatchDetails));

                    var deleteImage = new Image { Source = "Delete.png", HeightRequest = 35, WidthRequest = 35, BackgroundColor = Color.Transparent };
                    Grid.SetColumn(deleteImage, 0);
                    Grid.SetRow(deleteImage, 0);

                    var deleteGrid = new Grid()
                    {
                        BackgroundColor = Color.FromHex("#DC5960"),
                        HorizontalOptions = LayoutOptions.Fill,
                        VerticalOptions = LayoutOptions.Fill,
                        GestureRecognizers =
                        {
                            deleteTap
                        },
                        Children =
                        {
                            new Grid{VerticalOptions = LayoutOptions.Center,HorizontalOptions = LayoutOptions.Center,Children = { deleteImage } }
                        }
                    };
                    Grid.SetColumn(deleteGrid, 0);

                    return new Grid
                    {
                        ColumnDefinitions =
                        {
                            new ColumnDefinition {Width = new GridLength(1, GridUnitType.Star)}
                        },
                        Children =
                        {
                            deleteGrid
                        }
                    };
                });
            }

            // Three equal star columns give the date, size description and weight one third of the
            // row width each, all centred vertically.
            DataTemplate LoadDataTemplate1 =
            new DataTemplate(() =>
            {
                var dateLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                dateLabel.SetBinding(Label.TextProperty, "BatchDetailsDate");
                var sizeLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                sizeLabel.SetBinding(Label.TextProperty, "SizeDescription");
                var weightLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                weightLabel.SetBinding(Label.TextProperty, "BatchDetailsWeight");

                var grid = new Grid
                {

                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1,
                    RowDefinitions =
                    {
                        new RowDefinition{Height=new GridLength(1,GridUnitType.Star)}
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition {Width = new GridLength(1, GridUnitType.Star)},
                        new ColumnDefinition {Width = new GridLength(1, GridUnitType.Star)},
                        new ColumnDefinition {Width = new GridLength(1, GridUnitType.Star)}
                    }
                };
                grid.Children.Add(dateLabel, 0, 0);
                grid.Children.Add(sizeLabel, 1, 0);
                grid.Children.Add(weightLabel, 2, 0);

                return grid;
            });

            InitializeComponent();

            // Only "BOP1" and "BOP2" change the indicators; any other mill code, or none, leaves
            // the visibility set in XAML.
            if (Application.Current.Properties.ContainsKey("MillCode"))
            {
                if (Application.Current.Properties["MillCode"].ToString() == "BOP1")
                {
					NoStatus.IsVisible = true;
					YesStatus.IsVisible = false;
                }
                else if(Application.Current.Properties["MillCode"].ToString() == "BOP2")
                {
					NoStatusBOP2.IsVisible = true;
					YesStatusBOP2.IsVisible =false;
                }    
            }

            // Clears an open swipe by setting SwipedIndex to -1, but only when a swipe is active,
            // the tapped row index plus one differs from SwipedRowIndex and the tapped column
            // differs from SwipedIndex.
            grdBuildBatchDetails.CellTapped += (s, e) =>
            {
                if (grdBuildBatchDetails.SwipedIndex != -1 && grdBuildBatchDetails.SwipedRowIndex != e.RowIndex + 1
                && e.RowColumnIndex.ColumnIndex != grdBuildBatchDetails.SwipedIndex)
                    grdBuildBatchDetails.SwipedIndex = -1;
            };
        }

        protected override void ProcessScan(string barcodeText)
        {
            // The model handles the barcode first, so the fiber type, further details and quality
            // region read below already reflect this scan.
            BuildBatchModel.Scan(barcodeText);
            // Three cases follow: flag true, flag false and flag absent; the false and absent
            // cases set the same visibility.
            if (global::Xamarin.Forms.Application.Current.Properties.ContainsKey("IsFiberTypeVirginSelect"))
            {
                // Convert.ToBoolean works on the stored object, so a null value reads as false,
                // while a string other than "True" or "False" would throw a FormatException.
                if (Convert.ToBoolean(global::Xamarin.Forms.Application.Current.Properties["IsFiberTypeVirginSelect"]) == true)
                {
                    if ((BuildBatchModel.SelectedFiberTypeFurther != null) && (BuildBatchModel.FurtherDetails != null))
                    {
                        // In the virgin case with fiber type and further details both set, the
                        // fiber-mix panel is hidden, but isFiberMixScaCompRecVisible keeps
                        // whatever value it had from an earlier scan.
                        isFiberMixVisible = false;
                        scaCompRecFurtherStack.IsVisible = false;
                        if (BuildBatchModel.SelectedFiberTypeFurther.ToUpper() == "VIRGIN")
                        {
                            NoStatusVirginYes.IsVisible = false;
                            YesStatusVirginYes.IsVisible = true;
                        }
                    }
                }
                else if (Convert.ToBoolean(global::Xamarin.Forms.Application.Current.Properties["IsFiberTypeVirginSelect"]) == false)
                {
                    // The chained assignment sets both layout flags and the stack visibility to
                    // true in one step.
                    isFiberMixVisible = isFiberMixScaCompRecVisible = scaCompRecFurtherStack.IsVisible = true;
                    YesStatusVirginYes.IsVisible = false;
                    NoStatusVirginYes.IsVisible = true;
                    // A StyleId of "PinFound" on the editor marks that a pin is already present;
                    // the stack is then hidden and the editor locked.
                    if (noPinEditor.StyleId == "PinFound")
                    {
                        scaCompRecFurtherStack.IsVisible = false;
                        noPinEditor.IsEnabled = false;
                    }
                    else
                    {
                        scaCompRecFurtherStack.IsVisible = true;
                        noPinEditor.IsEnabled = true;
                    }

                }
            }
            else if (!global::Xamarin.Forms.Application.Current.Properties.ContainsKey("IsFiberTypeVirginSelect"))
            {
                isFiberMixVisible = isFiberMixScaCompRecVisible = scaCompRecFurtherStack.IsVisible = true;
                YesStatusVirginYes.IsVisible = false;
                NoStatusVirginYes.IsVisible = true;
                if (noPinEditor.StyleId == "PinFound")
                {
                    scaCompRecFurtherStack.IsVisible = false;
                    noPinEditor.IsEnabled = false;
                }
                else
                {
                    scaCompRecFurtherStack.IsVisible = true;
                    noPinEditor.IsEnabled = true;
                }
            }
            

            // Second pass decides the general YesStatus indicator: with fiber type and further
            // details present, the virgin case only hides NoStatus, while every other case shows
            // YesStatus.
            if ((BuildBatchModel.SelectedFiberTypeFurther != null)
               && (BuildBatchModel.FurtherDetails != null))
            {
                if (!global::Xamarin.Forms.Application.Current.Properties.ContainsKey("IsFiberTypeVirginSelect"))
                {
                    YesStatus.IsVisible = true;
                }
                else if (global::Xamarin.Forms.Application.Current.Properties.ContainsKey("IsFiberTypeVirginSelect"))
                {
                    if (Convert.ToBoolean(global::Xamarin.Forms.Application.Current.Properties["IsFiberTypeVirginSelect"]) == true)
                    {
                        NoStatus.IsVisible = false;
                        
                    }
                    else
                    {
                        YesStatus.IsVisible = true;
                    }
                }


            }
            else if (BuildBatchModel.SelectedQualityRegion == null)
            {
                // Without fiber details and with no quality region selected, the Yes indicator is
                // hidden.
                YesStatus.IsVisible = false;
            }
            else
            {
                YesStatus.IsVisible = true;
            }

            // This method only ever sets btnAddFurther enabled and never disables it, so once
            // enabled it stays enabled for later scans on this page.
            if (!global::Xamarin.Forms.Application.Current.Properties.ContainsKey("MillCode"))
            {
                // With no mill code stored, either the BOP1 or the BOP2 Yes indicator, together
                // with a selected quality region, is enough to enable Add Further.
                if (YesStatus.IsVisible == true || YesStatusBOP2.IsVisible == true)
                {
                    if (BuildBatchModel.SelectedQualityRegion != null)
                    {
                        btnAddFurther.IsEnabled = true;
                    }
                }
                else if (YesStatusVirginYes.IsVisible == true)
                {
                    btnAddFurther.IsEnabled = true;
                }
            }
            else if (Application.Current.Properties.ContainsKey("MillCode"))
            {
                // For BOP1 only YesStatus counts; for BOP2 only YesStatusBOP2 counts; in both, a
                // visible virgin Yes indicator enables the button without needing a quality
                // region.
                if (Application.Current.Properties["MillCode"].ToString() == "BOP1")
                {
                    if (YesStatus.IsVisible == true)
                    {
                        if (BuildBatchModel.SelectedQualityRegion != null)
                        {
                            btnAddFurther.IsEnabled = true;
                        }
                    }
                    else if (YesStatusVirginYes.IsVisible == true)
                    {
                        btnAddFurther.IsEnabled = true;
                    }
                }

                else if (Application.Current.Properties["MillCode"].ToString() == "BOP2")
                {
                    if (YesStatusBOP2.IsVisible == true)
                    {
                        if (BuildBatchModel.SelectedQualityRegion != null)
                        {
                            btnAddFurther.IsEnabled = true;
                        }
                    }
                    else if (YesStatusVirginYes.IsVisible == true)
                    {
                        btnAddFurther.IsEnabled = true;
                    }
                }

            }
        }

        protected override void OnBindingContextChanged()
        {
            // PageModel is set from the new BindingContext before the save button is wired,
            // because BuildBatchModel casts PageModel and would fail if it were still unset.
            base.OnBindingContextChanged();

            //After binding the page model is found to be null when interacting
            //with the page elements e.g. Picker,CheckBox,etc
            PageModel = (PageModel)BindingContext;

            //This command gets executed when the save button is tapped
            Save.Command = BuildBatchModel.SaveCommand;
            // The details grid is passed as the parameter, so SaveCommand receives the grid
            // control itself when Save is tapped.
            Save.CommandParameter = grdBuildBatchDetails;
            
        }


        /// <summary>
        /// Called when a property value changes
        /// </summary>
        /// <param name="propertyName"></param>
        protected override void OnPropertyChanged(string propertyName = null)
        {
            base.OnPropertyChanged(propertyName);

            // Only a change named after Size refreshes the labels, so the quality region label
            // updates only together with a size change.
            if (propertyName == nameof(BuildBatchModel.Size))
                SetSize();
        }

        /// <summary>
        /// Both flags are written in ProcessScan and read in Further_Tapped; they stay false until
        /// a scan sets them.
        /// </summary>
        bool isFiberMixVisible;
        bool isFiberMixScaCompRecVisible;
        private void Further_Tapped(object sender, EventArgs e)
        {
            // When both panels are shown, they are lifted 60 units from the bottom and given
            // z-indexes 1 and 2 so the scaCompRec stack draws above the further stack; otherwise
            // both return to z-index 0 with a 10-unit margin.
            if (isFiberMixScaCompRecVisible && isFiberMixVisible)
            {
                furtherStack.Margin = new Thickness(0, 0, 0, 60);
                scaCompRecFurtherStack.Margin = new Thickness(0, 0, 0, 60);
                scaCompRecFurtherStack.VerticalOptions = LayoutOptions.EndAndExpand;

                scaCompRecFurtherStack.Padding = new Thickness(13, 0, 0, 15);
                Grid.SetZIndex(furtherStack, 1);
                Grid.SetZIndex(scaCompRecFurtherStack, 2);
            }
            else
            {
                furtherStack.Margin = new Thickness(0, 0, 0, 10);
                Grid.SetZIndex(furtherStack, 0);
                Grid.SetZIndex(scaCompRecFurtherStack, 0);

            }

            // Visibility is applied after the layout so both stacks appear already in their final
            // position.
            furtherStack.IsVisible = isFiberMixVisible;
            scaCompRec.IsVisible = isFiberMixScaCompRecVisible;
            scaCompRecFurtherStack.IsVisible = isFiberMixScaCompRecVisible;
        }

        /// <summary>
        /// Each time the popup opens, the entry fields are cleared so old values do not carry into
        /// a new row; Quantity starts at 1 instead of null.
        /// </summary>
        private void SfPopupLayoutInvoice_Opened(object sender, EventArgs e)
        {
            BuildBatchModel.Density = null;
            BuildBatchModel.Length = null;
            BuildBatchModel.Thickness = null;
            BuildBatchModel.Weight = null;
            BuildBatchModel.Quantity = 1;
            BuildBatchModel.FurtherSize = null;
            BuildBatchModel.Width=null;
        }

        /// <summary>
        /// Removing the flag sends later scans down the absent-key path of ProcessScan; in the
        /// virgin case the flag is removed only when fiber type and further details are both set,
        /// otherwise it stays.
        /// </summary>
        private void btnAddFurther_Clicked(object sender, EventArgs e)
        {
            if (Application.Current.Properties.ContainsKey("IsFiberTypeVirginSelect"))
            {
                if (Convert.ToBoolean(Application.Current.Properties["IsFiberTypeVirginSelect"]) == true)
                {
                    if ((BuildBatchModel.SelectedFiberTypeFurther != null) &&
                        (BuildBatchModel.FurtherDetails != null))
                    {
                        Application.Current.Properties.Remove("IsFiberTypeVirginSelect"); ;
                    }
                }
                else
                {
                    Application.Current.Properties.Remove("IsFiberTypeVirginSelect"); ;
                }
            }
        }
    }
}
