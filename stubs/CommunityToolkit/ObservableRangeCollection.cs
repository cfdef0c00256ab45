// Stand-in for Xamarin.CommunityToolkit's ObservableRangeCollection<T> (the package is not served here):
// an ObservableCollection that adds a range of items with a single Reset notification.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;

namespace Xamarin.CommunityToolkit.ObjectModel
{
	public class ObservableRangeCollection<T> : ObservableCollection<T>
	{
		public ObservableRangeCollection()
		{
		}

		public ObservableRangeCollection(IEnumerable<T> collection) : base(collection)
		{
		}

		/// <summary>
		/// Adds every item, then raises one Reset change instead of one Add per item.
		/// </summary>
		public void AddRange(IEnumerable<T> collection)
		{
			AddRange(collection, NotifyCollectionChangedAction.Reset);
		}

		/// <summary>
		/// Adds every item, then raises one change: Add (with the added items and their start index)
		/// or Reset.
		/// </summary>
		public void AddRange(IEnumerable<T> collection, NotifyCollectionChangedAction notificationMode)
		{
			int intStart = Count;
			List<T> lstAdded = new List<T>();
			CheckReentrancy();
			bool blnAdded = false;
			foreach (T item in collection)
			{
				Items.Add(item);
				lstAdded.Add(item);
				blnAdded = true;
			}

			if (!blnAdded)
				return;

			OnPropertyChanged(new PropertyChangedEventArgs(nameof(Count)));
			OnPropertyChanged(new PropertyChangedEventArgs("Item[]"));
			if (notificationMode == NotifyCollectionChangedAction.Add)
				OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, lstAdded, intStart));
			else
				OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}
	}
}
