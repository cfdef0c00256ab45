/*
 * Sets up a translucent red Syncfusion button as a 100×100 circle near the bottom-right of an
 * AbsoluteLayout.
 */
using Syncfusion.XForms.Buttons;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FloatingActionButton : SfButton
    {
        public FloatingActionButton()
        {
            InitializeComponent();
            // With PositionProportional, x and y of .95 are fractions of the layout, while the 100
            // width and height stay absolute.
            AbsoluteLayout.SetLayoutBounds(this, new Rectangle(.95, .95, 100, 100));
            AbsoluteLayout.SetLayoutFlags(this, AbsoluteLayoutFlags.PositionProportional);
            this.HorizontalOptions = LayoutOptions.End;
            this.VerticalOptions = LayoutOptions.End;
            this.Margin = new Thickness(0, 0, 15, 15);
            this.FontAttributes = FontAttributes.Bold;
            this.FontSize = 20;
            this.WidthRequest = 100;
            this.HeightRequest = 100;
            // Half the width rounds the corners fully into a circle: 100 / 2 = 50.
            this.CornerRadius = this.WidthRequest / 2;
            this.Opacity = 0.8;
            this.BackgroundColor = Color.Red;
        }
    }
}
