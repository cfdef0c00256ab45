// Stand-in for Infragistics.Win (NetAdvantage WinForms), written for 004_ValtatiaIPManager: the
// appearance objects, enums and UI elements its designers and forms use. Appearances are held
// and the plain WinForms controls in this library apply the few that change what is shown.
using System;
using System.Drawing;

namespace Infragistics.Win
{
	public enum DefaultableBoolean { Default, True, False }
	public enum Alpha { Default, Opaque, Transparent, UseAlphaLevel }
	public enum UIElementBorderStyle { Default, None, Dotted, Dashed, Solid, Inset, Raised, InsetSoft, RaisedSoft, Etched, Rounded1, Rounded4 }
	public enum GradientStyle { Default, None, Vertical, Horizontal, ForwardDiagonal, BackwardDiagonal, Elliptical, Rectangular, Circular, VerticalBump, HorizontalBump }
	public enum GradientAlignment { Default, Element, Client, Form, Container }
	public enum TextTrimming { Default, None, Character, Word, EllipsisCharacter, EllipsisWord, EllipsisPath }
	public enum HeaderStyle { Default, Standard, WindowsXPCommand, XPThemed, Flat }

	/// <summary>Font settings of an appearance.</summary>
	public class FontData
	{
		public float SizeInPoints { get; set; }
		public DefaultableBoolean Bold { get; set; }
		public string Name { get; set; }
	}

	/// <summary>Colours, image and text settings of one UI part.</summary>
	public class Appearance
	{
		private FontData m_fdFontData = new FontData();

		public object Image { get; set; }
		public Color BackColor { get; set; }
		public Color BackColor2 { get; set; }
		public Alpha BackColorAlpha { get; set; }
		public GradientStyle BackGradientStyle { get; set; }
		public GradientAlignment BackGradientAlignment { get; set; }
		public Color BorderColor { get; set; }
		public Color ForeColor { get; set; }
		public string TextHAlignAsString { get; set; }
		public TextTrimming TextTrimming { get; set; }
		public FontData FontData { get { return m_fdFontData; } }
	}

	/// <summary>Holder of one appearance, as the AppearancesSmall/AppearancesLarge properties.</summary>
	public class AppearanceHolder
	{
		public Appearance Appearance { get; set; }
	}

	/// <summary>A part of a control's surface, as the mouse last entered it.</summary>
	public class UIElement
	{
		private UIElement m_uieParent;
		private UIElement m_uieLastElementEntered;

		public UIElement() { }
		public UIElement(UIElement uieParent) { m_uieParent = uieParent; }

		public UIElement Parent { get { return m_uieParent; } }
		public UIElement LastElementEntered { get { return m_uieLastElementEntered; } set { m_uieLastElementEntered = value; } }

		/// <summary>The nearest element of the given type, this one included, walking up the parents.</summary>
		public UIElement GetAncestor(Type typAncestor)
		{
			for (UIElement uie = this; uie != null; uie = uie.Parent)
			{
				if (typAncestor.IsInstanceOfType(uie)) return uie;
			}
			return null;
		}
	}
}

namespace Infragistics.Win.UltraWinTabs
{
	public enum TabCloseButtonLocation { Default, None, HeaderArea, Tab }
}
