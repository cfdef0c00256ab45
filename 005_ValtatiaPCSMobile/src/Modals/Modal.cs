/*
 * A Frame with a shadow, rounded corners and fixed spacing that fades in and out when its
 * PopupShow bindable property changes. The change callback makes the frame visible before fading
 * it to opaque. When hiding, it fades to transparent first and only then sets it invisible.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    public class Modal : Frame
    {
        public static readonly BindableProperty PopupShowProperty = BindableProperty.Create(nameof(PopupShow), typeof(bool), typeof(NewBatchModal), false, BindingMode.OneWay, null, PopupShowOnPropertyChanged);

        /// <summary>
        /// Any bindable that is not a Modal is ignored. Visibility is switched on before the
        /// fade-in so the animation can be seen. It is switched off only after the fade-out
        /// finishes. Each fade takes 100 ms.
        /// </summary>
        public static async void PopupShowOnPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            Modal control = bindable as Modal;

            if ( control != null)
            {
                if ((bool)newValue == true)
                {
                    control.IsVisible = true;
                    await control.FadeTo(1, 100);
                }
                else
                {
                    await control.FadeTo(0, 100);
                    control.IsVisible = false;
                }

            }
        }

        public bool PopupShow
        {
            get { return (bool)GetValue(PopupShowProperty); }
            set { SetValue(PopupShowProperty, value); }
        }

        /// <summary>
        /// Corner radius, padding and margin are all 5 units.
        /// </summary>
        public Modal()
        {
            HasShadow = true;
            CornerRadius = 5;
            Padding = new Thickness(5,5,5,5);
            Margin = new Thickness(5, 5, 5, 5);
        }
    }
}
