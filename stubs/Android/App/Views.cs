// Stand-in: Android.Views, Android.Widget, Android.Graphics: plain view objects that hold what is set
// on them (focus, padding, background, selection), with nothing drawn.
using System;
using Android.Content;
using Android.Graphics.Drawables;

namespace Android.Views
{
	public class View : Java.Lang.Object
	{
		public View() { }
		public View(Context ctxContext) { Context = ctxContext; }

		public Context Context { get; }
		/// <summary>
		/// The token exists from construction whether or not the view is in a window; on Android,
		/// WindowToken is null until the view is attached to one.
		/// </summary>
		public Android.OS.IBinder WindowToken { get; } = new Token();
		public bool Focusable { get; set; } = true;
		public bool FocusableInTouchMode { get; set; } = true;
		public bool HasFocus { get; private set; }
		public Drawable Background { get; set; }
		public int PaddingLeft { get; private set; }
		public int PaddingTop { get; private set; }
		public int PaddingRight { get; private set; }
		public int PaddingBottom { get; private set; }

		public event EventHandler<FocusChangeEventArgs> FocusChange;

		public void SetPadding(int intLeft, int intTop, int intRight, int intBottom)
		{
			PaddingLeft = intLeft; PaddingTop = intTop; PaddingRight = intRight; PaddingBottom = intBottom;
		}

		[Obsolete]
		public void SetBackgroundDrawable(Drawable dDrawable) => Background = dDrawable;

		/// <summary>
		/// Only Focusable is checked, and other views keep their focus. On Android, focus moves
		/// away from the view that held it, and a hidden view is refused.
		/// </summary>
		public bool RequestFocus()
		{
			if (!Focusable)
				return false;
			SetFocus(true);
			return true;
		}

		public void ClearFocus() => SetFocus(false);

		protected virtual void OnFocusChanged(bool blnFocus) { }

		private void SetFocus(bool blnFocus)
		{
			if (HasFocus == blnFocus)
				return;
			HasFocus = blnFocus;
			OnFocusChanged(blnFocus);
			FocusChange?.Invoke(this, new FocusChangeEventArgs(blnFocus));
		}

		public class FocusChangeEventArgs : EventArgs
		{
			public FocusChangeEventArgs(bool blnHasFocus) { HasFocus = blnHasFocus; }
			public bool HasFocus { get; }
		}

		private class Token : Android.OS.IBinder { }
	}

	public class ViewGroup : View
	{
		public ViewGroup() { }
		public ViewGroup(Context ctxContext) : base(ctxContext) { }
	}

	public class Window : Java.Lang.Object
	{
		public View DecorView { get; } = new View();
	}

	[Flags]
	public enum GravityFlags
	{
		NoGravity = 0,
		Top = 48,
		Bottom = 80,
		Left = 3,
		Right = 5,
		CenterVertical = 16,
		CenterHorizontal = 1,
		Center = 17,
		Start = 8388611,
		End = 8388613,
		FillVertical = 112,
	}
}

namespace Android.Views.InputMethods
{
	public enum HideSoftInputFlags { None = 0, ImplicitOnly = 1, NotAlways = 2 }

	/// <summary>The soft keyboard: there is none here; hiding it is recorded.</summary>
	public class InputMethodManager : Java.Lang.Object
	{
		public static int HideCount { get; private set; }

		/// <summary>
		/// The token and flags are ignored and true is always returned; each call only adds to a
		/// count shared by every instance. Android acts on the keyboard of the window the token
		/// names.
		/// </summary>
		public bool HideSoftInputFromWindow(Android.OS.IBinder bToken, HideSoftInputFlags hsifFlags)
		{
			HideCount++;
			return true;
		}
	}
}

namespace Android.Widget
{
	public class TextView : Android.Views.View
	{
		public TextView() { }
		public TextView(Context ctxContext) : base(ctxContext) { }

		public string Text { get; set; }
		public Android.Views.GravityFlags Gravity { get; set; }
		public Drawable[] CompoundDrawablesRelative { get; private set; } = new Drawable[4];

		public void SetCompoundDrawablesRelativeWithIntrinsicBounds(Drawable dStart, Drawable dTop, Drawable dEnd, Drawable dBottom)
		{
			CompoundDrawablesRelative = new[] { dStart, dTop, dEnd, dBottom };
		}
	}

	public class EditText : TextView
	{
		public EditText() { }
		public EditText(Context ctxContext) : base(ctxContext) { }

		public bool ShowSoftInputOnFocus { get; set; } = true;
		public bool SelectAllOnFocus { get; private set; }
		public bool AllSelected { get; private set; }

		public void SetSelectAllOnFocus(bool blnSelectAll) => SelectAllOnFocus = blnSelectAll;
		public void SelectAll() => AllSelected = true;

		protected override void OnFocusChanged(bool blnFocus)
		{
			if (blnFocus && SelectAllOnFocus)
				SelectAll();
		}
	}

	public class Toast : Java.Lang.Object { }
}

namespace Android.Graphics
{
	/// <summary>An ARGB colour.</summary>
	public struct Color
	{
		public Color(int intArgb) { ToArgb = intArgb; }
		public Color(byte r, byte g, byte b, byte a = 255) { ToArgb = (a << 24) | (r << 16) | (g << 8) | b; }

		public int ToArgb { get; }
		public byte A => (byte)(ToArgb >> 24);
		public byte R => (byte)(ToArgb >> 16);
		public byte G => (byte)(ToArgb >> 8);
		public byte B => (byte)ToArgb;

		public static Color Black => new Color(0, 0, 0);
		public static Color White => new Color(255, 255, 255);
		public static Color Transparent => new Color(0, 0, 0, 0);

		public static implicit operator int(Color cColor) => cColor.ToArgb;
	}
}

namespace Android.Graphics.Drawables
{
	public class Drawable : Java.Lang.Object
	{
		public int ResourceId { get; set; }
		public Android.Graphics.Rect Bounds { get; private set; }

		public void SetBounds(int intLeft, int intTop, int intRight, int intBottom)
		{
			Bounds = new Android.Graphics.Rect(intLeft, intTop, intRight, intBottom);
		}

		public int IntrinsicWidth { get; set; } = 24;
		public int IntrinsicHeight { get; set; } = 24;
	}

	/// <summary>A shape with fill, corner radius and stroke.</summary>
	public class GradientDrawable : Drawable
	{
		public int Color { get; private set; }
		public float CornerRadius { get; private set; }
		public int StrokeWidth { get; private set; }
		public int StrokeColor { get; private set; }

		public void SetColor(int intColor) => Color = intColor;
		public void SetCornerRadius(float fltRadius) => CornerRadius = fltRadius;
		public void SetStroke(int intWidth, int intColor) { StrokeWidth = intWidth; StrokeColor = intColor; }
	}
}

namespace Android.Graphics
{
	public class Rect : Java.Lang.Object
	{
		public Rect(int intLeft, int intTop, int intRight, int intBottom) { Left = intLeft; Top = intTop; Right = intRight; Bottom = intBottom; }
		public int Left { get; }
		public int Top { get; }
		public int Right { get; }
		public int Bottom { get; }
	}
}
