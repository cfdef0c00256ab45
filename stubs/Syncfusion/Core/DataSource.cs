// Stand-in for Syncfusion.DataSource's DataSource (Syncfusion is not served here): the items of a
// source collection as a list shows them (DisplayItems), after an optional filter, kept in step with
// the source when it raises collection changes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

namespace Syncfusion.DataSource
{
	public class DataSource
	{
		#region Fields
		private IEnumerable m_ienSource;
		private Predicate<object> m_prdFilter;
		private readonly List<object> m_lstDisplayItems = new List<object>();
		#endregion

		#region Events
		/// <summary>
		/// Raised after DisplayItems was rebuilt.
		/// </summary>
		public event EventHandler DisplayItemsChanged;
		#endregion

		#region Properties
		/// <summary>
		/// The collection the items come from.
		/// </summary>
		public IEnumerable Source
		{
			get { return m_ienSource; }
			set
			{
				if (m_ienSource is INotifyCollectionChanged nccOld)
				{
					nccOld.CollectionChanged -= Source_CollectionChanged;
				}
				m_ienSource = value;
				if (m_ienSource is INotifyCollectionChanged nccNew)
				{
					nccNew.CollectionChanged += Source_CollectionChanged;
				}
				Refresh();
			}
		}

		/// <summary>
		/// Items for which the predicate returns false are left out of DisplayItems.
		/// </summary>
		public Predicate<object> Filter
		{
			get { return m_prdFilter; }
			set { m_prdFilter = value; }
		}

		/// <summary>
		/// The source's items in order, filtered.
		/// </summary>
		public IList<object> DisplayItems
		{
			get { return m_lstDisplayItems; }
		}
		#endregion

		#region Methods
		public void RefreshFilter()
		{
			Refresh();
		}

		public void Refresh()
		{
			m_lstDisplayItems.Clear();
			if (m_ienSource != null)
			{
				foreach (object objItem in m_ienSource.Cast<object>().ToList())
				{
					if (m_prdFilter == null || m_prdFilter(objItem))
					{
						m_lstDisplayItems.Add(objItem);
					}
				}
			}
			DisplayItemsChanged?.Invoke(this, EventArgs.Empty);
		}

		private void Source_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			Refresh();
		}
		#endregion
	}
}
