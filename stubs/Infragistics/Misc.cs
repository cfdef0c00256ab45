// Stand-in for Infragistics.Win.UltraWinExplorerBar, .Misc, .UltraWinTabbedMdi and
// .UltraWinProgressBar, written for 004_ValtatiaIPManager: the side menu becomes a panel of plain
// buttons (named after each item's Key) that raise ItemClick; the splitter is a WinForms Splitter;
// the progress bar is a WinForms ProgressBar; the tabbed-MDI manager leaves the MDI windows as they are.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinExplorerBar
{
	/// <summary>
	/// Imitates the Infragistics explorer bar, splitter, tabbed-MDI manager and progress bar with
	/// plain WinForms controls. The explorer bar builds its caption labels and item buttons only
	/// when EndInit runs. Its style and theme settings are only stored.
	/// </summary>
	public enum ItemHotTrackStyle { Default, None, Underline, HighlightText }
	public enum UltraExplorerBarStyle { ExplorerBar, Listbar, OutlookNavigationPane, Toolbox, VisualStudio2005Toolbox }
	public enum UltraExplorerBarViewStyle { Default, Standard, XP, XPExplorerBar, Office2003, Office2007, VisualStudio2005 }

	public class ItemSettings
	{
		public AppearanceHolder AppearancesSmall { get; } = new AppearanceHolder();
		public ItemHotTrackStyle HotTrackStyle { get; set; }
	}

	public class UltraExplorerBarItem
	{
		internal UltraExplorerBarGroup m_uebgGroup;
		public string Key { get; set; }
		public string Text { get; set; }
		public ItemSettings Settings { get; } = new ItemSettings();
		public UltraExplorerBarGroup Group { get { return m_uebgGroup; } }
	}

	public class UltraExplorerBarItemsCollection : IEnumerable<UltraExplorerBarItem>
	{
		private readonly List<UltraExplorerBarItem> m_lstItems = new List<UltraExplorerBarItem>();
		private readonly UltraExplorerBarGroup m_uebgGroup;

		internal UltraExplorerBarItemsCollection(UltraExplorerBarGroup uebgGroup) { m_uebgGroup = uebgGroup; }

		public void AddRange(UltraExplorerBarItem[] aitmItems)
		{
			foreach (UltraExplorerBarItem itmItem in aitmItems) itmItem.m_uebgGroup = m_uebgGroup;
			m_lstItems.AddRange(aitmItems);
		}

		public UltraExplorerBarItem this[string strKey] { get { return m_lstItems.First(i => i.Key == strKey); } }
		public UltraExplorerBarItem this[int intIndex] { get { return m_lstItems[intIndex]; } }
		public IEnumerator<UltraExplorerBarItem> GetEnumerator() { return m_lstItems.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class UltraExplorerBarGroup
	{
		public UltraExplorerBarGroup() { Items = new UltraExplorerBarItemsCollection(this); }
		public string Key { get; set; }
		public string Text { get; set; }
		public UltraExplorerBarItemsCollection Items { get; }
	}

	public class UltraExplorerBarGroupsCollection : IEnumerable<UltraExplorerBarGroup>
	{
		private readonly List<UltraExplorerBarGroup> m_lstGroups = new List<UltraExplorerBarGroup>();

		public void AddRange(UltraExplorerBarGroup[] agrpGroups) { m_lstGroups.AddRange(agrpGroups); }
		public UltraExplorerBarGroup this[string strKey] { get { return m_lstGroups.First(g => g.Key == strKey); } }
		public UltraExplorerBarGroup this[int intIndex] { get { return m_lstGroups[intIndex]; } }
		public IEnumerator<UltraExplorerBarGroup> GetEnumerator() { return m_lstGroups.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	public class ItemEventArgs : EventArgs
	{
		public ItemEventArgs(UltraExplorerBarItem itmItem) { Item = itmItem; }
		public UltraExplorerBarItem Item { get; }
	}

	public delegate void ItemClickEventHandler(object sender, ItemEventArgs e);

	/// <summary>Side menu: a caption per group and a button per item.</summary>
	public class UltraExplorerBar : Panel, ISupportInitialize
	{
		public UltraExplorerBar() { AutoScroll = true; }

		public event ItemClickEventHandler ItemClick;

		public UltraExplorerBarGroupsCollection Groups { get; } = new UltraExplorerBarGroupsCollection();
		public ItemSettings ItemSettings { get; } = new ItemSettings();
		public UltraExplorerBarStyle Style { get; set; }
		public DefaultableBoolean UseOsThemes { get; set; }
		public UltraExplorerBarViewStyle ViewStyle { get; set; }

		public void BeginInit() { }

		/// <summary>
		/// The controls are built once from Groups as they stand at this call. Groups or items
		/// added later do not show until EndInit runs again, whereas the Infragistics control
		/// updates as its collections change.
		/// </summary>
		public void EndInit()
		{
			Controls.Clear();
			List<Control> lstControls = new List<Control>();
			foreach (UltraExplorerBarGroup grpGroup in Groups)
			{
				lstControls.Add(new Label { Text = grpGroup.Text, Dock = DockStyle.Top, Height = 24, Font = new Font(Font, FontStyle.Bold), TextAlign = ContentAlignment.MiddleLeft });
				foreach (UltraExplorerBarItem itmItem in grpGroup.Items)
				{
					UltraExplorerBarItem itmClicked = itmItem;
					Button btnItem = new Button { Name = itmItem.Key, Text = itmItem.Text, Dock = DockStyle.Top, Height = 26, TextAlign = ContentAlignment.MiddleLeft, FlatStyle = FlatStyle.Flat };
					btnItem.FlatAppearance.BorderSize = 0;
					btnItem.Click += (sender, e) => OnItemClick(new ItemEventArgs(itmClicked));
					lstControls.Add(btnItem);
				}
			}
			// Docked controls stack from the last added, so they are added in reverse.
			lstControls.Reverse();
			Controls.AddRange(lstControls.ToArray());
		}

		protected virtual void OnItemClick(ItemEventArgs e)
		{
			ItemClick?.Invoke(this, e);
		}
	}
}

namespace Infragistics.Win.Misc
{
	public class SplitterDragCompletedEventArgs : EventArgs { }

	public delegate void SplitterDragCompletedEventHandler(object sender, SplitterDragCompletedEventArgs e);

	/// <summary>A WinForms Splitter that reports the end of each drag.</summary>
	public class UltraSplitter : Splitter
	{
		public event SplitterDragCompletedEventHandler SplitterDragCompleted;

		public int RestoreExtent { get; set; }

		protected override void OnSplitterMoved(SplitterEventArgs sevent)
		{
			base.OnSplitterMoved(sevent);
			SplitterDragCompleted?.Invoke(this, new SplitterDragCompletedEventArgs());
		}
	}
}

namespace Infragistics.Win.UltraWinTabbedMdi
{
	public enum ViewStyle { Default, Standard, Office2003, VisualStudio2005, Office2007 }

	public class TabGroupSettings
	{
		public UltraWinTabs.TabCloseButtonLocation CloseButtonLocation { get; set; }
	}

	/// <summary>Holds the tabbed-MDI settings; the MDI child windows show as plain MDI windows.</summary>
	public class UltraTabbedMdiManager : Component, ISupportInitialize
	{
		public UltraTabbedMdiManager() { }
		public UltraTabbedMdiManager(IContainer icContainer) { icContainer?.Add(this); }

		public Form MdiParent { get; set; }
		public TabGroupSettings TabGroupSettings { get; } = new TabGroupSettings();
		public ViewStyle ViewStyle { get; set; }

		public void BeginInit() { }
		/// <summary>
		/// This does nothing in the stub, so the MDI child windows keep their plain MDI frames. The
		/// Infragistics manager would show them as tabs.
		/// </summary>
		public void EndInit() { }
	}
}

namespace Infragistics.Win.UltraWinProgressBar
{
	public class UltraProgressBar : ProgressBar { }
}
