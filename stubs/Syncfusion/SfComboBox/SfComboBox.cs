// Stand-in for Syncfusion's SfComboBox (Syncfusion is not served here), written from the app's XAML: a
// plain Xamarin.Forms Picker of the DataSource items (DisplayMemberPath, else ToString) whose pick is
// SelectedItem, bound both ways. In a multi-select mode (Token, Delimiter) SelectedItem is, as the control
// documents, a collection (ObservableCollection<object>) of the items picked so far: each pick adds one, and
// the picks the page model adds to it are shown as they change.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using Xamarin.Forms;

namespace Syncfusion.XForms.ComboBox
{
	public enum MultiSelectMode
	{
		None,
		Token,
		Delimiter
	}

	public class SfComboBox : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty DataSourceProperty = BindableProperty.Create(nameof(DataSource), typeof(IEnumerable), typeof(SfComboBox), null, propertyChanged: OnDataSourceChanged);
		public static readonly BindableProperty DisplayMemberPathProperty = BindableProperty.Create(nameof(DisplayMemberPath), typeof(string), typeof(SfComboBox), null, propertyChanged: OnDataSourceChanged);
		public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(SfComboBox), null, BindingMode.TwoWay, propertyChanged: (b, o, n) => ((SfComboBox)b).OnSelectedItemChanged(o, n));
		public static readonly BindableProperty MultiSelectModeProperty = BindableProperty.Create(nameof(MultiSelectMode), typeof(MultiSelectMode), typeof(SfComboBox), MultiSelectMode.None);
		#endregion

		#region Fields
		private readonly Picker m_pkrPicker = new Picker();
		#endregion

		public SfComboBox()
		{
			m_pkrPicker.SelectedIndexChanged += (sender, e) => Pick();
			Content = m_pkrPicker;
		}

		#region Properties
		public IEnumerable DataSource
		{
			get { return (IEnumerable)GetValue(DataSourceProperty); }
			set { SetValue(DataSourceProperty, value); }
		}

		public string DisplayMemberPath
		{
			get { return (string)GetValue(DisplayMemberPathProperty); }
			set { SetValue(DisplayMemberPathProperty, value); }
		}

		public object SelectedItem
		{
			get { return GetValue(SelectedItemProperty); }
			set { SetValue(SelectedItemProperty, value); }
		}

		public MultiSelectMode MultiSelectMode
		{
			get { return (MultiSelectMode)GetValue(MultiSelectModeProperty); }
			set { SetValue(MultiSelectModeProperty, value); }
		}
		#endregion

		private static void OnDataSourceChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfComboBox scbBox = (SfComboBox)bindable;
			scbBox.m_pkrPicker.ItemDisplayBinding = string.IsNullOrEmpty(scbBox.DisplayMemberPath) ? null : new Binding(scbBox.DisplayMemberPath);
			scbBox.m_pkrPicker.ItemsSource = scbBox.DataSource?.Cast<object>().ToList();
			scbBox.ShowSelectedItem();
		}

		/// <summary>In a multi-select mode the picks' collection is followed as it changes.</summary>
		private void OnSelectedItemChanged(object objOld, object objNew)
		{
			if (objOld is INotifyCollectionChanged nccOld)
				nccOld.CollectionChanged -= OnPicksChanged;
			if (objNew is INotifyCollectionChanged nccNew)
				nccNew.CollectionChanged += OnPicksChanged;
			ShowSelectedItem();
		}

		private void OnPicksChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			ShowSelectedItem();
		}

		/// <summary>The picker shows the one selected item; in a multi-select mode it shows the last pick.</summary>
		private void ShowSelectedItem()
		{
			m_pkrPicker.SelectedItem = MultiSelectMode == MultiSelectMode.None ? SelectedItem : (SelectedItem as IEnumerable)?.Cast<object>().LastOrDefault();
		}

		/// <summary>A pick selects the item, or in a multi-select mode adds it to the picks.</summary>
		private void Pick()
		{
			if (MultiSelectMode == MultiSelectMode.None)
				SelectedItem = m_pkrPicker.SelectedItem;
			else if (m_pkrPicker.SelectedItem != null)
				SelectedItem = new ObservableCollection<object>((SelectedItem as IEnumerable)?.Cast<object>().Append(m_pkrPicker.SelectedItem).Distinct() ?? new[] { m_pkrPicker.SelectedItem });
		}
	}
}
