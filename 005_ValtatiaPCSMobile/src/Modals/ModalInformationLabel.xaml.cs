/*
 * Label subclass that loads its compiled XAML and carries a bindable TapNote string alongside its
 * own text.
 */
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ModalInformationLabel : Label
    {
        /// <summary>
        /// TapNote defaults to an empty string, not null, and by default a binding flows one way,
        /// from source to this label.
        /// </summary>
        public static readonly BindableProperty TapNoteProperty = BindableProperty.Create(nameof(TapNote), typeof(string), typeof(ModalInformationLabel), string.Empty,BindingMode.OneWay);

        public string TapNote
        {
            get => (string)GetValue(TapNoteProperty);
            set => SetValue(TapNoteProperty, value);
        }

        public ModalInformationLabel() => InitializeComponent();
    }
}
