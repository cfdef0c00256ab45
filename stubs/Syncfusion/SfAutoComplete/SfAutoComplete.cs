// Stand-in for Syncfusion's SfAutoComplete (Syncfusion is not served here), written from the app's XAML
// and code: a plain Xamarin.Forms Entry with a list of suggestions under it, the items of DataSource
// whose display text (DisplayMemberPath, else ToString) starts with or contains what was typed, each
// shown with ItemTemplate. A tap on a suggestion makes it SelectedItem / SelectedValue (bound both
// ways), puts its text in the entry and raises SelectionChanged; typing raises ValueChanged, the
// entry's Completed raises Completed.
using System;
using System.Collections;
using System.Linq;
using System.Reflection;
using Xamarin.Forms;

namespace Syncfusion.SfAutoComplete.XForms
{
	public enum AutoCompleteMode
	{
		Suggest,
		Append,
		SuggestAppend
	}

	public class SelectionChangedEventArgs : EventArgs
	{
		public object Value { get; internal set; }
	}

	public class ValueChangedEventArgs : EventArgs
	{
		public string Value { get; internal set; }
	}

	public class SfAutoComplete : ContentView
	{
		#region Bindable properties
		public static readonly BindableProperty DataSourceProperty = BindableProperty.Create(nameof(DataSource), typeof(IEnumerable), typeof(SfAutoComplete), null, propertyChanged: OnSuggestionsChanged);
		public static readonly BindableProperty DisplayMemberPathProperty = BindableProperty.Create(nameof(DisplayMemberPath), typeof(string), typeof(SfAutoComplete), null, propertyChanged: OnSuggestionsChanged);
		public static readonly BindableProperty SelectedItemProperty = BindableProperty.Create(nameof(SelectedItem), typeof(object), typeof(SfAutoComplete), null, BindingMode.TwoWay, propertyChanged: OnSelectedItemChanged);
		public static readonly BindableProperty SelectedValueProperty = BindableProperty.Create(nameof(SelectedValue), typeof(object), typeof(SfAutoComplete), null, BindingMode.TwoWay);
		public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(SfAutoComplete), string.Empty, BindingMode.TwoWay, propertyChanged: OnTextChanged);
		public static readonly BindableProperty TextSizeProperty = BindableProperty.Create(nameof(TextSize), typeof(double), typeof(SfAutoComplete), 14d, propertyChanged: (b, o, n) => ((SfAutoComplete)b).m_entText.FontSize = (double)n);
		/// <summary>
		/// AutoCompleteMode has no change handler and is never read in this stub, so Append and
		/// SuggestAppend act like Suggest. In Syncfusion's control, these modes complete the typed
		/// text in the entry.
		/// </summary>
		public static readonly BindableProperty AutoCompleteModeProperty = BindableProperty.Create(nameof(AutoCompleteMode), typeof(AutoCompleteMode), typeof(SfAutoComplete), AutoCompleteMode.Suggest);
		public static readonly BindableProperty ItemTemplateProperty = BindableProperty.Create(nameof(ItemTemplate), typeof(DataTemplate), typeof(SfAutoComplete), null, propertyChanged: OnSuggestionsChanged);
		#endregion

		#region Fields
		private readonly Entry m_entText = new Entry();
		/// <summary>
		/// Suggestions are laid out in the control itself, below the entry, so showing them pushes
		/// the views under it down. Syncfusion shows them in a drop-down.
		/// </summary>
		private readonly StackLayout m_stlSuggestions = new StackLayout { Spacing = 0, IsVisible = false };
		private bool m_blnSelecting;
		#endregion

		#region Events
		public event EventHandler<SelectionChangedEventArgs> SelectionChanged;
		public event EventHandler<ValueChangedEventArgs> ValueChanged;
		public event EventHandler Completed;
		#endregion

		#region Constructor
		public SfAutoComplete()
		{
			m_entText.TextChanged += (sender, e) => Text = e.NewTextValue;
			m_entText.Completed += (sender, e) => Completed?.Invoke(this, EventArgs.Empty);
			Content = new StackLayout { Spacing = 0, Children = { m_entText, m_stlSuggestions } };
		}
		#endregion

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

		public object SelectedValue
		{
			get { return GetValue(SelectedValueProperty); }
			set { SetValue(SelectedValueProperty, value); }
		}

		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		[TypeConverter(typeof(FontSizeConverter))]
		public double TextSize
		{
			get { return (double)GetValue(TextSizeProperty); }
			set { SetValue(TextSizeProperty, value); }
		}

		public AutoCompleteMode AutoCompleteMode
		{
			get { return (AutoCompleteMode)GetValue(AutoCompleteModeProperty); }
			set { SetValue(AutoCompleteModeProperty, value); }
		}

		public DataTemplate ItemTemplate
		{
			get { return (DataTemplate)GetValue(ItemTemplateProperty); }
			set { SetValue(ItemTemplateProperty, value); }
		}
		#endregion

		#region Methods
		/// <summary>
		/// The item's text: its DisplayMemberPath property, else ToString.
		/// </summary>
		private string DisplayText(object objItem)
		{
			if (objItem == null)
			{
				return string.Empty;
			}
			if (!string.IsNullOrEmpty(DisplayMemberPath))
			{
				PropertyInfo piMember = objItem.GetType().GetProperty(DisplayMemberPath);
				if (piMember != null)
				{
					return Convert.ToString(piMember.GetValue(objItem)) ?? string.Empty;
				}
			}
			return objItem.ToString();
		}

		private static void OnTextChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfAutoComplete sacBox = (SfAutoComplete)bindable;
			if (sacBox.m_entText.Text != (string)newValue)
			{
				sacBox.m_entText.Text = (string)newValue;
			}
			if (!sacBox.m_blnSelecting)
			{
				sacBox.ValueChanged?.Invoke(sacBox, new ValueChangedEventArgs { Value = (string)newValue });
				sacBox.ShowSuggestions();
			}
		}

		private static void OnSuggestionsChanged(BindableObject bindable, object oldValue, object newValue)
		{
			((SfAutoComplete)bindable).ShowSuggestions();
		}

		private static void OnSelectedItemChanged(BindableObject bindable, object oldValue, object newValue)
		{
			SfAutoComplete sacBox = (SfAutoComplete)bindable;
			sacBox.m_blnSelecting = true;
			sacBox.Text = sacBox.DisplayText(newValue);
			sacBox.m_blnSelecting = false;
			sacBox.SelectedValue = newValue;
		}

		/// <summary>
		/// Lists the items whose text starts with (first) or contains the typed text; nothing while the
		/// entry is empty.
		/// </summary>
		private void ShowSuggestions()
		{
			m_stlSuggestions.Children.Clear();
			string strTyped = Text ?? string.Empty;
			if (DataSource == null || strTyped.Length == 0)
			{
				m_stlSuggestions.IsVisible = false;
				return;
			}
			// This stub matches any item whose text contains the typed text, lists the starts-with
			// matches first, and drops an item whose text equals the typed text exactly.
			// Syncfusion's control filters by its SuggestionMode, which is StartsWith by default.
			var lstMatches = DataSource.Cast<object>()
				.Select(o => new { Item = o, Text = DisplayText(o) })
				.Where(m => m.Text.IndexOf(strTyped, StringComparison.CurrentCultureIgnoreCase) >= 0 && m.Text != strTyped)
				.OrderBy(m => m.Text.StartsWith(strTyped, StringComparison.CurrentCultureIgnoreCase) ? 0 : 1)
				.ToList();
			foreach (var objMatch in lstMatches)
			{
				View vwSuggestion = null;
				if (ItemTemplate != null)
				{
					object objContent = ItemTemplate.CreateContent();
					vwSuggestion = objContent as View ?? (objContent as ViewCell)?.View;
				}
				if (vwSuggestion == null)
				{
					vwSuggestion = new Label { Text = objMatch.Text, Padding = new Thickness(5) };
				}
				vwSuggestion.BindingContext = objMatch.Item;
				object objItem = objMatch.Item;
				TapGestureRecognizer tgrTap = new TapGestureRecognizer();
				tgrTap.Tapped += (sender, e) => Select(objItem);
				vwSuggestion.GestureRecognizers.Add(tgrTap);
				m_stlSuggestions.Children.Add(vwSuggestion);
			}
			m_stlSuggestions.IsVisible = lstMatches.Count > 0;
		}

		private void Select(object objItem)
		{
			SelectedItem = objItem;
			m_stlSuggestions.IsVisible = false;
			SelectionChanged?.Invoke(this, new SelectionChangedEventArgs { Value = objItem });
		}
		#endregion
	}
}
