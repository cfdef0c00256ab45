/*
 * Renders BorderedEditor on Android by drawing its border and fill as the native background and
 * applying its left and right padding. On first attach, text is centred vertically, then the
 * background and padding are built from the element. Later property changes rebuild only the
 * background or only the padding. The renderer keeps one BorderRenderer, which owns the current
 * background drawable; it is disposed whenever a new one replaces it and when the renderer is
 * disposed.
 */
using System.ComponentModel;
using Android.Content;
using Android.Views;
using Valtatia.PCS.Mobile.Controls.Renderers;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(BorderedEditor), typeof(Valtatia.PCS.Mobile.Droid.BorderEditorRenderer))]
namespace Valtatia.PCS.Mobile.Droid
{
    /// <summary>
    /// Renders BorderedEditor, taking border and padding from its properties.
    /// </summary>
    public class BorderEditorRenderer : EditorRenderer
    {
        /// <summary>
        /// Owns the drawable currently set as Control.Background, so it must stay alive while that
        /// background is shown and is disposed only when replaced.
        /// </summary>
        private BorderRenderer _renderer;
        const GravityFlags DefaultGravity = GravityFlags.CenterVertical;

        public BorderEditorRenderer(Context context) : base(context)
        {
        }

        protected override void OnElementChanged(ElementChangedEventArgs<Editor> e)
        {
            base.OnElementChanged(e);

            // Setup runs only when a new element first attaches; a renderer moved from an old
            // element, or one whose element was removed, is left as it is.
            if (e.OldElement != null || Element == null)
            {
                return;
            }

            // Vertical centring is applied to any Editor, before the BorderedEditor check below.
            Control.Gravity = DefaultGravity;

            BorderedEditor editorEx = Element as BorderedEditor;
            if (editorEx == null)
            {
                return;
            }

            UpdateBackground(editorEx);
            UpdatePadding(editorEx);
        }

        protected override void OnElementPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            base.OnElementPropertyChanged(sender, e);

            if (!(Element is BorderedEditor))
            {
                return;
            }

            BorderedEditor editorEx = Element as BorderedEditor;

            // Any of these four properties changes the background drawable, so all of them lead to
            // a full rebuild.
            if (e.PropertyName == BorderedEditor.BorderWidthProperty.PropertyName ||
                e.PropertyName == BorderedEditor.BorderColorProperty.PropertyName ||
                e.PropertyName == BorderedEditor.BorderRadiusProperty.PropertyName ||
                e.PropertyName == VisualElement.BackgroundColorProperty.PropertyName)
            {
                UpdateBackground(editorEx);
            }
            else if ((e.PropertyName == BorderedEntry.LeftPaddingProperty.PropertyName) ||
                     (e.PropertyName == BorderedEntry.RightPaddingProperty.PropertyName))
            {
                UpdatePadding(editorEx);
            }
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            if (disposing)
            {
                if (_renderer != null)
                {
                    _renderer.Dispose();
                    _renderer = null;
                }
            }
        }

        private void UpdateBackground(BorderedEditor editorEx)
        {
            // The previous BorderRenderer and its drawable are disposed before a new one is made,
            // so only one native drawable is held at a time.
            if (_renderer != null)
            {
                _renderer.Dispose();
                _renderer = null;
            }

            _renderer = new BorderRenderer();
            Control.Background = _renderer.GetBorderBackground(editorEx.BorderColor, editorEx.BackgroundColor,
                                    editorEx.BorderWidth, editorEx.BorderRadius);
        }

        private void UpdatePadding(BorderedEditor editorEx)
        {
            // Padding is given in device-independent units and converted to pixels, then
            // truncated; e.g. LeftPadding 10 at density 2.5 gives 25 px. Top and bottom are always
            // 0.
            Control.SetPadding((int)Android.App.Application.Context.ToPixels(editorEx.LeftPadding), 0, (int)Android.App.Application.Context.ToPixels(editorEx.RightPadding), 0);
        }
    }
}
