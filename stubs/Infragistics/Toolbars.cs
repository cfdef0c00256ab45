// Stand-in for Infragistics.Win.UltraWinToolbars, written for 004_ValtatiaIPManager: the ribbon of
// each window becomes a plain ToolStrip in the window's top dock area, one button per ribbon tool
// (named after the tool's Key); a click raises ToolClick with that tool.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinToolbars
{
	/// <summary>
	/// Imitates the Infragistics toolbars manager and ribbon by keeping tools, tabs and groups as
	/// plain lists. EndInit turns each tool of each ribbon group into a ToolStripButton on one
	/// strip in the top dock area. That dock area must already name the manager through
	/// ToolbarsManager.
	/// </summary>
	public enum DockedPosition { Top, Bottom, Left, Right, Floating }
	public enum RibbonToolSize { Default, ImageOnly, Normal, Large }
	public enum ToolbarStyle { Default, Office2000, OfficeXP, Office2003, VisualStudio2005, Office2007, Office2010, Office2013 }

	/// <summary>Caption and images a tool shows, shared by every instance of one Key.</summary>
	public class SharedProps
	{
		public string Caption { get; set; }
		public AppearanceHolder AppearancesLarge { get; } = new AppearanceHolder();
		public AppearanceHolder AppearancesSmall { get; } = new AppearanceHolder();
	}

	/// <summary>Settings of one placement of a tool.</summary>
	public class InstanceProps
	{
		public RibbonToolSize PreferredSizeOnRibbon { get; set; }
		public RibbonToolSize MinimumSizeOnRibbon { get; set; }
		public bool IsFirstInGroup { get; set; }
	}

	public abstract class ToolBase
	{
		private string m_strCustomizedCaption;
		internal ToolStripItem m_tsiItem;

		protected ToolBase(string strKey) { Key = strKey; }

		public string Key { get; }
		public SharedProps SharedPropsInternal { get; } = new SharedProps();
		public SharedProps SharedProps { get { return SharedPropsInternal; } }
		public InstanceProps InstanceProps { get; } = new InstanceProps();

		/// <summary>Caption of this placement only; shown in place of the shared caption.</summary>
		public string CustomizedCaption
		{
			get { return m_strCustomizedCaption; }
			set
			{
				m_strCustomizedCaption = value;
				if (m_tsiItem != null) m_tsiItem.Text = value;
			}
		}
	}

	public class ButtonTool : ToolBase
	{
		public ButtonTool(string strKey) : base(strKey) { }
	}

	public class ToolsCollection : IEnumerable<ToolBase>
	{
		private readonly List<ToolBase> m_lstTools = new List<ToolBase>();

		public void AddRange(ToolBase[] atbTools) { m_lstTools.AddRange(atbTools); }
		public void Add(ToolBase tbTool) { m_lstTools.Add(tbTool); }
		public int Count { get { return m_lstTools.Count; } }
		public ToolBase this[int intIndex] { get { return m_lstTools[intIndex]; } }
		public ToolBase this[string strKey] { get { return m_lstTools.First(t => t.Key == strKey); } }
		public bool Exists(string strKey) { return m_lstTools.Any(t => t.Key == strKey); }
		public IEnumerator<ToolBase> GetEnumerator() { return m_lstTools.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class RibbonGroup
	{
		public RibbonGroup(string strKey) { Key = strKey; }
		public string Key { get; }
		public string Caption { get; set; }
		public int MergeOrder { get; set; }
		public ToolsCollection Tools { get; } = new ToolsCollection();
	}

	public class RibbonGroupCollection : IEnumerable<RibbonGroup>
	{
		private readonly List<RibbonGroup> m_lstGroups = new List<RibbonGroup>();

		public void AddRange(RibbonGroup[] argGroups) { m_lstGroups.AddRange(argGroups); }
		public RibbonGroup this[int intIndex] { get { return m_lstGroups[intIndex]; } }
		public RibbonGroup this[string strKey] { get { return m_lstGroups.First(g => g.Key == strKey); } }
		public IEnumerator<RibbonGroup> GetEnumerator() { return m_lstGroups.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class RibbonTab
	{
		public RibbonTab(string strKey) { Key = strKey; }
		public string Key { get; }
		public string Caption { get; set; }
		public int MergeOrder { get; set; }
		public RibbonGroupCollection Groups { get; } = new RibbonGroupCollection();
	}

	public class RibbonTabCollection : IEnumerable<RibbonTab>
	{
		private readonly List<RibbonTab> m_lstTabs = new List<RibbonTab>();

		public void AddRange(RibbonTab[] artTabs) { m_lstTabs.AddRange(artTabs); }
		public RibbonTab this[int intIndex] { get { return m_lstTabs[intIndex]; } }
		public RibbonTab this[string strKey] { get { return m_lstTabs.First(t => t.Key == strKey); } }
		public int Count { get { return m_lstTabs.Count; } }
		public IEnumerator<RibbonTab> GetEnumerator() { return m_lstTabs.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class RibbonGroupSettings
	{
		public Appearance CaptionAppearance { get; set; }
	}

	public class Ribbon
	{
		private readonly RibbonTabCollection m_rtcTabs = new RibbonTabCollection();

		public Image ApplicationMenuButtonImage { get; set; }
		public UIElementBorderStyle GroupBorderStyle { get; set; }
		public RibbonGroupSettings GroupSettings { get; } = new RibbonGroupSettings();
		public RibbonTabCollection NonInheritedRibbonTabs { get { return m_rtcTabs; } }
		public RibbonTabCollection Tabs { get { return m_rtcTabs; } }
		/// <summary>
		/// This is stored only. The stub shows its strip whatever this value is.
		/// </summary>
		public bool Visible { get; set; }
	}

	public class ToolClickEventArgs : EventArgs
	{
		public ToolClickEventArgs(ToolBase tbTool) { Tool = tbTool; }
		public ToolBase Tool { get; }
	}

	public delegate void ToolClickEventHandler(object sender, ToolClickEventArgs e);

	/// <summary>Owns the tools and ribbon of one window and shows them in its top dock area.</summary>
	public class UltraToolbarsManager : Component, ISupportInitialize
	{
		internal readonly List<UltraToolbarsDockArea> m_lstDockAreas = new List<UltraToolbarsDockArea>();
		private ToolStrip m_tsRibbon;

		public UltraToolbarsManager() { }
		public UltraToolbarsManager(IContainer icContainer) { icContainer?.Add(this); }

		public event ToolClickEventHandler ToolClick;

		public int DesignerFlags { get; set; }
		public Control DockWithinContainer { get; set; }
		public Type DockWithinContainerBaseType { get; set; }
		public bool Office2007UICompatibility { get; set; }
		public Ribbon Ribbon { get; } = new Ribbon();
		public ToolsCollection Tools { get; } = new ToolsCollection();
		public DefaultableBoolean ShowMenuShadows { get; set; }
		public ToolbarStyle Style { get; set; }
		public int ShowFullMenusDelay { get; set; }

		/// <summary>The strip that shows the ribbon tools, once built.</summary>
		public ToolStrip RibbonStrip { get { return m_tsRibbon; } }

		public void BeginInit() { }

		/// <summary>
		/// Unlike a real ribbon, tabs are not shown one at a time. All groups of all tabs go on one
		/// strip, parted by separators and without group captions. Nothing is built when no top
		/// dock area is registered or when the strip already exists.
		/// </summary>
		public void EndInit()
		{
			UltraToolbarsDockArea udaTop = m_lstDockAreas.FirstOrDefault(d => d.DockedPosition == DockedPosition.Top);
			if (udaTop == null || m_tsRibbon != null) return;

			m_tsRibbon = new ToolStrip { Dock = DockStyle.Fill, GripStyle = ToolStripGripStyle.Hidden, ImageScalingSize = new Size(32, 32) };
			foreach (RibbonTab rtTab in Ribbon.Tabs)
			{
				foreach (RibbonGroup rgGroup in rtTab.Groups)
				{
					if (m_tsRibbon.Items.Count > 0) m_tsRibbon.Items.Add(new ToolStripSeparator());
					foreach (ToolBase tbTool in rgGroup.Tools)
					{
						m_tsRibbon.Items.Add(CreateButton(tbTool));
					}
				}
			}
			udaTop.Controls.Add(m_tsRibbon);
			udaTop.Height = m_tsRibbon.PreferredSize.Height + 4;
		}

		private ToolStripButton CreateButton(ToolBase tbTool)
		{
			// Only the Image of the large appearance, or else the small one, is used. The colours
			// and fonts of appearances have no effect here.
			SharedProps spShared = Tools.Exists(tbTool.Key) ? Tools[tbTool.Key].SharedPropsInternal : tbTool.SharedPropsInternal;
			Appearance appImage = spShared.AppearancesLarge.Appearance ?? spShared.AppearancesSmall.Appearance;
			ToolStripButton tsbButton = new ToolStripButton
			{
				Name = tbTool.Key,
				Text = tbTool.CustomizedCaption ?? spShared.Caption ?? tbTool.Key,
				Image = appImage?.Image as Image,
				TextImageRelation = TextImageRelation.ImageAboveText,
				DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
			};
			tsbButton.Click += (sender, e) => OnToolClick(new ToolClickEventArgs(tbTool));
			tbTool.m_tsiItem = tsbButton;
			return tsbButton;
		}

		protected virtual void OnToolClick(ToolClickEventArgs e)
		{
			ToolClick?.Invoke(this, e);
		}
	}

	/// <summary>An edge of the window where the manager places its toolbars.</summary>
	public class UltraToolbarsDockArea : Panel
	{
		private DockedPosition m_dpDockedPosition;
		private UltraToolbarsManager m_utmManager;

		public DockedPosition DockedPosition
		{
			get { return m_dpDockedPosition; }
			set
			{
				m_dpDockedPosition = value;
				switch (value)
				{
					case DockedPosition.Top: Dock = DockStyle.Top; break;
					case DockedPosition.Bottom: Dock = DockStyle.Bottom; break;
					case DockedPosition.Left: Dock = DockStyle.Left; break;
					case DockedPosition.Right: Dock = DockStyle.Right; break;
				}
			}
		}

		public int InitialResizeAreaExtent { get; set; }

		public UltraToolbarsManager ToolbarsManager
		{
			get { return m_utmManager; }
			set
			{
				m_utmManager?.m_lstDockAreas.Remove(this);
				m_utmManager = value;
				m_utmManager?.m_lstDockAreas.Add(this);
			}
		}
	}
}
