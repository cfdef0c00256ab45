/*
 * Builds the database settings page in code. The page shows a connection-method picker above a
 * four-tab view: one tab for a SQL web service and one each for the PCS, SMS and MP databases,
 * with a loading overlay over the whole page. The three database tabs use the same helpers:
 * CreateDatabaseForm for the five connection entries, a packet-size row, extra option rows and a
 * Test & Save/Save button pair. They differ only in the binding paths passed in. The controls hold
 * no values of their own, and every value, visibility flag and command comes from a binding, so
 * the page model must expose each named path.
 */
using Valtatia.PCS.Mobile.Controls;
using FreshMvvm;
using Plugin.Settings;
using Xamarin.Forms;
using Syncfusion.XForms.Buttons;
using Plugin.Settings.Abstractions;
using Syncfusion.XForms.TabView;
using Xamarin.Essentials;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class DatabaseSettingPage : BaseDatabasePage
    {
        #region Fields
        /// <summary>
        /// Unlike the other controls, which are reachable only through the layout tree, these four
        /// are kept as fields; all are assigned while InitializeComponent runs.
        /// </summary>
        private Picker pckDatabaseConnectionMethod;
        private SfTabView sfTabView;
        private Entry txtSQLWebServiceUrl;
        private Entry txtSQLWebServiceApiKey;
        #endregion

        #region Constructors
        public DatabaseSettingPage()
        {
            // The fields above stay null until this call returns, and every binding stays inert
            // until a BindingContext is set.
            InitializeComponent();
            this.Title = "Database Settings";
            // Every binding path on the page resolves against the page's page model, which the
            // controls inherit from the page's BindingContext once it is set.
        }
        #endregion

        #region Layout
        /// <summary>
        /// The picker and divider go above the tab view inside one scroll view, and the Loading
        /// control is then added to the same implicit grid cell. Because it is added later, it is
        /// drawn over the scroll view. Tabs are added in a fixed order, so the web service tab is
        /// index 0.
        /// </summary>
        private void InitializeComponent()
        {
            this.Title = "Database Settings";

            var rootGrid = new Grid { RowSpacing = 0 };
            var rootScrollView = new ScrollView { BackgroundColor = Color.Transparent };
            var mainLayout = new StackLayout();

            var connectionLayout = new StackLayout();
            connectionLayout.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");
            pckDatabaseConnectionMethod = new Picker { StyleId = "pckDatabaseConnectionMethod" };
            pckDatabaseConnectionMethod.SetBinding(Picker.ItemsSourceProperty, "DatabaseConnectionMethods");
            pckDatabaseConnectionMethod.SetBinding(Picker.SelectedItemProperty, "DatabaseConnectionMethod");
            connectionLayout.Children.Add(pckDatabaseConnectionMethod);
            connectionLayout.Children.Add(new Label { Style = GetStyle("LabelDividerStyle") });
            mainLayout.Children.Add(connectionLayout);

            sfTabView = new SfTabView
            {
                StyleId = "sfTabView",
                DisplayMode = Syncfusion.XForms.TabView.TabDisplayMode.ImageWithText,
                EnableSwiping = true,
                OverflowMode = Syncfusion.XForms.TabView.OverflowMode.Scroll,
                IsTabStop = false,
                TabHeaderPosition = Syncfusion.XForms.TabView.TabHeaderPosition.Bottom,
                VisibleHeaderCount = 2,
                TabHeaderBackgroundColor = Color.FromHex("#2196F3"),
                TabHeight = 70,
                SelectionIndicatorSettings = new Syncfusion.XForms.TabView.SelectionIndicatorSettings
                {
                    Color = Color.White,
                    Position = Syncfusion.XForms.TabView.SelectionIndicatorPosition.Bottom
                }
            };
            sfTabView.Items.Add(CreateWebServiceTab());
            sfTabView.Items.Add(CreatePCSDatabaseTab());
            sfTabView.Items.Add(CreateSMSDatabaseTab());
            sfTabView.Items.Add(CreateMPDatabaseTab());
            mainLayout.Children.Add(sfTabView);

            rootScrollView.Content = mainLayout;
            rootGrid.Children.Add(rootScrollView);
            rootGrid.Children.Add(new Controls.Loading());

            this.Content = rootGrid;
        }

        /// <summary>
        /// Unlike the database tabs, this tab has a single Test button and no Save button.
        /// </summary>
        private SfTabItem CreateWebServiceTab()
        {
            var layout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            layout.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");

            layout.Children.Add(new Label { Text = "SQL Web Service Url:", Style = GetStyle("LabelBoldStyle") });
            txtSQLWebServiceUrl = new Entry { StyleId = "txtSQLWebServiceUrl" };
            txtSQLWebServiceUrl.SetBinding(Entry.TextProperty, "SQLWebServiceUrl");
            layout.Children.Add(txtSQLWebServiceUrl);

            layout.Children.Add(new Label { Text = "SQL Web Service Key:", Style = GetStyle("LabelBoldStyle") });
            txtSQLWebServiceApiKey = new Entry { StyleId = "txtSQLWebServiceApiKey" };
            txtSQLWebServiceApiKey.SetBinding(Entry.TextProperty, "SQLWebServiceKey");
            layout.Children.Add(txtSQLWebServiceApiKey);

            var btnTest = new Button { Text = "Test" };
            btnTest.SetBinding(Button.CommandProperty, "TestWebServiceCommand");
            layout.Children.Add(btnTest);

            var tabItem = CreateTabItem("SQL Web Service", layout);
            // When IsWebService is false, the whole tab is hidden and only the three database tabs
            // remain.
            tabItem.SetBinding(SfTabItem.IsVisibleProperty, "IsWebService");
            return tabItem;
        }

        /// <summary>
        /// Only the PCS tab has the segment-download and SQL-encryption checkboxes, and its
        /// packet-size label is vertically centred where SMS and MP use Fill.
        /// </summary>
        private SfTabItem CreatePCSDatabaseTab()
        {
            var form = CreateDatabaseForm(LayoutOptions.FillAndExpand, "DBServerName", "DBName", "DBLogin", "DBPassword", "DBConnectionTimeout");
            form.Children.Add(CreateReducePacketSizeGrid("PCSReducePacketSize", "PCSReducePacketSizeValue", LayoutOptions.Center));
            form.Children.Add(CreateCheckBoxGrid("DownloadDataBySegment", "Download Data By Segment"));
            form.Children.Add(CreateCheckBoxGrid("EncryptSQLConnection", "Encrypt SQL Connections"));

            var layout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            layout.Children.Add(form);
            layout.Children.Add(CreateButtonLayout("TestSaveCommand", "SaveCommand"));

            return CreateTabItem("PCS Database", layout);
        }

        /// <summary>
        /// The SMS form alone uses StartAndExpand, and it adds a clone row whose command parameter
        /// is "SMS".
        /// </summary>
        private SfTabItem CreateSMSDatabaseTab()
        {
            var form = CreateDatabaseForm(LayoutOptions.StartAndExpand, "SMSDBServerName", "SMSDBName", "SMSDBLogin", "SMSDBPassword", "SMSDBConnectionTimeout");
            form.Children.Add(CreateReducePacketSizeGrid("SMSReducePacketSize", "SMSReducePacketSizeValue", LayoutOptions.Fill));
            form.Children.Add(CreateCloneGrid("SMS"));

            var layout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            layout.Children.Add(form);
            layout.Children.Add(CreateButtonLayout("TestSaveSMSCommand", "SaveSMSCommand"));

            return CreateTabItem("SMS Database", layout);
        }

        private SfTabItem CreateMPDatabaseTab()
        {
            // This follows the same structure as the SMS tab, with MP-prefixed paths and the
            // parameter "MP" for the clone row.
            var form = CreateDatabaseForm(LayoutOptions.FillAndExpand, "MPDBServerName", "MPDBName", "MPDBLogin", "MPDBPassword", "MPDBConnectionTimeout");
            form.Children.Add(CreateReducePacketSizeGrid("MPReducePacketSize", "MPReducePacketSizeValue", LayoutOptions.Fill));
            form.Children.Add(CreateCloneGrid("MP"));

            var layout = new StackLayout
            {
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            layout.Children.Add(form);
            layout.Children.Add(CreateButtonLayout("TestSaveMPCommand", "SaveMPCommand"));

            return CreateTabItem("MP Database", layout);
        }

        /// <summary>
        /// Each tab gets the same "database" icon from the Font Awesome solid font file, so the
        /// icon depends on that font being available under this exact name. The content is wrapped
        /// in a ScrollView so a long form can scroll inside its tab.
        /// </summary>
        private SfTabItem CreateTabItem(string title, View content)
        {
            return new SfTabItem
            {
                Title = title,
                SelectionColor = Color.White,
                TitleFontColor = Color.LightBlue,
                FontIconFontColor = Color.LightBlue,
                TitleFontSize = 16,
                FontIconFontFamily = "Font Awesome 5 Free-Solid-900.otf",
                IconFont = "database",
                Content = new ScrollView
                {
                    BackgroundColor = Color.Transparent,
                    Content = content
                }
            };
        }

        /// <summary>
        /// Entries always appear in the order server, database, login, password, timeout, and they
        /// are identified only by placeholders, with no separate labels.
        /// </summary>
        private StackLayout CreateDatabaseForm(LayoutOptions verticalOptions, string serverNamePath, string databaseNamePath, string loginPath, string passwordPath, string timeoutPath)
        {
            var form = new StackLayout
            {
                VerticalOptions = verticalOptions,
                Spacing = 8
            };
            form.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");

            form.Children.Add(CreateEntry("Server Name", serverNamePath));
            form.Children.Add(CreateEntry("Database Name", databaseNamePath));
            form.Children.Add(CreateEntry("Login User", loginPath));

            // The password entry is masked and gets explicit white background and black text,
            // unlike the other entries.
            var txtPassword = CreateEntry("Password", passwordPath);
            txtPassword.BackgroundColor = Color.White;
            txtPassword.TextColor = Color.Black;
            txtPassword.IsPassword = true;
            form.Children.Add(txtPassword);

            var txtTimeout = CreateEntry("Connection Timeout", timeoutPath);
            // Keyboard.Numeric only changes the on-screen keyboard; the bound value still comes
            // from the entry's text.
            txtTimeout.Keyboard = Keyboard.Numeric;
            form.Children.Add(txtTimeout);

            return form;
        }

        private Entry CreateEntry(string placeholder, string bindingPath)
        {
            var entry = new Entry
            {
                Placeholder = placeholder,
                HorizontalOptions = LayoutOptions.Fill
            };
            entry.SetBinding(Entry.TextProperty, bindingPath);
            return entry;
        }

        /// <summary>
        /// The three star columns are in the ratio 5:25:25. Of 55 parts, the checkbox gets about 9%
        /// of the width and the label and value entry about 45% each.
        /// </summary>
        private Grid CreateReducePacketSizeGrid(string checkedPath, string valuePath, LayoutOptions labelVerticalOptions)
        {
            var grid = new Grid { VerticalOptions = LayoutOptions.FillAndExpand };
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(5, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(25, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(25, GridUnitType.Star) });
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            var chkReducePacketSize = new CheckBox();
            chkReducePacketSize.SetBinding(CheckBox.IsCheckedProperty, checkedPath);
            grid.Children.Add(chkReducePacketSize, 0, 0);

            var lblReducePacketSize = new Label
            {
                Text = "Reduce Packet Size",
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
                VerticalOptions = labelVerticalOptions
            };
            grid.Children.Add(lblReducePacketSize, 1, 0);

            var txtReducePacketSize = new Entry
            {
                Keyboard = Keyboard.Numeric,
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Entry))
            };
            txtReducePacketSize.SetBinding(Entry.TextProperty, valuePath);
            // Visibility binds to the same path as the checkbox, so the value entry is shown only
            // while packet reduction is checked.
            txtReducePacketSize.SetBinding(VisualElement.IsVisibleProperty, checkedPath);
            grid.Children.Add(txtReducePacketSize, 2, 0);

            return grid;
        }

        /// <summary>
        /// The 5:50 column ratio gives the checkbox 1/11 of the row width. No row definitions are
        /// added, so both children share the single implicit row.
        /// </summary>
        private Grid CreateCheckBoxGrid(string checkedPath, string text)
        {
            var grid = new Grid();
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(5, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50, GridUnitType.Star) });

            var checkBox = new CheckBox();
            checkBox.SetBinding(CheckBox.IsCheckedProperty, checkedPath);
            grid.Children.Add(checkBox, 0, 0);

            var label = new Label
            {
                Text = text,
                FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label)),
                VerticalOptions = LayoutOptions.Center
            };
            grid.Children.Add(label, 1, 0);

            return grid;
        }

        private Grid CreateCloneGrid(string commandParameter)
        {
            var grid = new Grid { VerticalOptions = LayoutOptions.FillAndExpand };
            // Column 0 is left empty, so the button occupies the right half of the row.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50, GridUnitType.Star) });
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            // SMS and MP both bind the same ClonePCSDBSettingCommand, so this parameter is what
            // tells the command which tab invoked it.
            var btnClone = new Button
            {
                Text = "Clone PCS\nDB Settings",
                Padding = new Thickness(0),
                CommandParameter = commandParameter
            };
            btnClone.SetBinding(Button.CommandProperty, "ClonePCSDBSettingCommand");
            grid.Children.Add(btnClone, 1, 0);

            return grid;
        }

        private StackLayout CreateButtonLayout(string testSaveCommandPath, string saveCommandPath)
        {
            // End vertical options place the Test & Save and Save buttons below the form within
            // the tab's layout.
            var layout = new StackLayout { VerticalOptions = LayoutOptions.End };
            layout.SetBinding(global::Xamarin.Forms.Layout.PaddingProperty, "MyPadding");

            var btnTestSave = new Button { Text = "Test & Save" };
            btnTestSave.SetBinding(Button.CommandProperty, testSaveCommandPath);
            layout.Children.Add(btnTestSave);

            var btnSave = new Button { Text = "Save" };
            btnSave.SetBinding(Button.CommandProperty, saveCommandPath);
            layout.Children.Add(btnSave);

            return layout;
        }

        /// <summary>
        /// Looks up a style in application-level resources. Application.Current must already be set
        /// and must hold the key, and the cast requires that entry to be a Style.
        /// </summary>
        private static Style GetStyle(string key)
        {
            return (Style)Application.Current.Resources[key];
        }
        #endregion
    }
}
