/*
 * BorderedEntry is the single-line Entry counterpart of BorderedEditor, with the same five
 * settings: border colour, width and corner radius, plus left and right padding. They are kept as
 * static BindableProperty fields with the same defaults and binding modes. The class has no
 * drawing logic of its own and only exposes the values for XAML, styles and bindings.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Controls.Renderers
{
    public class BorderedEntry : Entry
    {
        /// <summary>
        /// The Transparent default means the border colour stays invisible until it is assigned.
        /// TwoWay lets bindings without an explicit mode update their source.
        /// </summary>
        public static BindableProperty BorderColorProperty = BindableProperty.Create(propertyName: "BorderColor", returnType: typeof(Color), declaringType: typeof(BorderedEntry), defaultValue: Color.Transparent, defaultBindingMode: BindingMode.TwoWay);
        public static BindableProperty BorderWidthProperty = BindableProperty.Create(propertyName: "BorderWidth", returnType: typeof(float), declaringType: typeof(BorderedEntry), defaultValue: null, defaultBindingMode: BindingMode.TwoWay);
        public static BindableProperty BorderRadiusProperty = BindableProperty.Create(propertyName: "BorderRadius", returnType: typeof(float), declaringType: typeof(BorderedEntry), defaultValue: null, defaultBindingMode: BindingMode.TwoWay);
        /// <summary>
        /// The padding defaults of 5 apply whenever the value was never set.
        /// </summary>
        public static BindableProperty LeftPaddingProperty = BindableProperty.Create(propertyName: "LeftPadding", returnType: typeof(int), declaringType: typeof(BorderedEntry), defaultValue: 5, defaultBindingMode: BindingMode.TwoWay);
        public static BindableProperty RightPaddingProperty = BindableProperty.Create(propertyName: "RightPadding", returnType: typeof(int), declaringType: typeof(BorderedEntry), defaultValue: 5, defaultBindingMode: BindingMode.TwoWay);
        public BorderedEntry()
        {
        }

        /// <summary>
        /// These getters cast the stored object back to its declared type, so each field's
        /// returnType must match the cast used here.
        /// </summary>
        public Color BorderColor
        {
            get { return (Color)GetValue(BorderColorProperty); }
            set { SetValue(BorderColorProperty, value); }
        }

        public float BorderWidth
        {
            get { return (float)GetValue(BorderWidthProperty); }
            set { SetValue(BorderWidthProperty, value); }
        }

        public float BorderRadius
        {
            get { return (float)GetValue(BorderRadiusProperty); }
            set { SetValue(BorderRadiusProperty, value); }
        }

        public int LeftPadding
        {
            get { return (int)GetValue(LeftPaddingProperty); }
            set { SetValue(LeftPaddingProperty, value); }
        }

        public int RightPadding
        {
            get { return (int)GetValue(RightPaddingProperty); }
            set { SetValue(RightPaddingProperty, value); }
        }
    }
}
