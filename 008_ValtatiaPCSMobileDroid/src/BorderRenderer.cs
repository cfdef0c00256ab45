/*
 * Builds a GradientDrawable that fills a control's background and can add a rounded corner radius
 * and a stroked border. Each call disposes the drawable made by the previous call, so a drawable
 * from an earlier call must no longer be in use. Disposing the renderer releases the last
 * drawable.
 */
using System;
using Android.Content.Res;
using Android.Graphics.Drawables;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

namespace Valtatia.PCS.Mobile.Droid
{
    public class BorderRenderer : IDisposable
    {
        private GradientDrawable _background;

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_background != null)
                {
                    _background.Dispose();
                    _background = null;
                }                
            }
        }

        public Drawable GetBorderBackground(Color borderColor, Color backgroundColor, float borderWidth, float borderRadius)
        {
            if (_background != null)
            {
                _background.Dispose();
                _background = null;
            }

            // Negative widths and radii are clamped to 0, which later means no stroke or no
            // rounding.
            borderWidth = borderWidth > 0 ? borderWidth : 0;
            borderRadius = borderRadius > 0 ? borderRadius : 0;
            // Color.Default carries no real colour value, so it is mapped to Transparent before it
            // is converted to an Android colour.
            borderColor = borderColor != Color.Default ? borderColor : Color.Transparent;
            backgroundColor = backgroundColor != Color.Default ? backgroundColor : Color.Transparent;

            var borderWidthinPxs = Android.App.Application.Context.ToPixels(borderWidth);
            var borderRadiusInPxs = Android.App.Application.Context.ToPixels(borderRadius);

            _background = new GradientDrawable();
            _background.SetColor(backgroundColor.ToAndroid());
            // At 0 px the corners stay square, because the radius is not set.
            if (borderRadiusInPxs > 0)
            {
                _background.SetCornerRadius(borderRadiusInPxs);
            }

            // The stroke is drawn only when it would be visible; e.g. width 1 at density 2.5 gives
            // 2.5 px, which is cast to a 2 px stroke.
            if ((borderColor != Color.Transparent) && (borderWidthinPxs > 0))
            {
                _background.SetStroke((int)borderWidthinPxs, borderColor.ToAndroid());
            }

            return _background;
        }
    }
}
