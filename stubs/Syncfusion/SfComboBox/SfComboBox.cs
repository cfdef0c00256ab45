// Stand-in for Syncfusion's SfComboBox (Syncfusion is not served here), written from the app's XAML: a
// plain Xamarin.Forms Picker of the DataSource items (DisplayMemberPath, else ToString) whose pick is
// SelectedItem, bound both ways. The app binds SelectedItem to one item, so one item is picked whatever
// MultiSelectMode says.
using System;
using System.Collections;
using System.Collections.Generic;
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
		public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(SfComboBox), null, BindingMode.TwoWay, propertyChanged: (b, o, n) => ((SfComboBox)b).m_pkrPicker.SelectedItem = n);
		public static readonly BindableProperty MultiSelectModeProperty = BindableProperty.Create(nameof(MultiSelectMode), typeof(MultiSelectMode), typeof(SfComboBox), MultiSelectMode.None);
		#endregion

		#region Fields
		private readonly Picker m_pkrPicker = new Picker();
		#endregion

		public SfComboBox()
		{
			m_pkrPicker.SelectedIndexChanged += (sender, e) => SelectedItem = m_pkrPicker.SelectedItem;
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
			scbBox.m_pkrPicker.SelectedItem = scbBox.SelectedItem;
		}
	}
}
