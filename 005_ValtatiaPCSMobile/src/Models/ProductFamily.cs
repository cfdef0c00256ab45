/*
 * Groups product lines under one family in an observable collection, so bound lists follow adds
 * and removes. Each child holds a code, a description and a quantity. Children support edits that
 * can be rolled back: BeginEdit uses reflection to snapshot every writable property declared on
 * the child, CancelEdit writes that snapshot back, and EndEdit discards it.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Valtatia.PCS.Mobile.Models
{
	public class ProductFamily
	{
		public ObservableCollection<ProductChild> Children { get; set; }

		public void Add(string strCode, string strDesc, int intQty)
		{
			Children.Add(new ProductChild(strCode, strDesc, intQty));
		}

		public ProductFamily()
		{
			Children = new ObservableCollection<ProductChild>();
		}

		public class ProductChild : INotifyPropertyChanged, IEditableObject
		{
			private int m_intQty;
			private Dictionary<string, object> storedValues;

			public string ProductCode { get; set; }
			public string ProductDescription { get; set; }
			/// <summary>
			/// Only Qty raises PropertyChanged; changes to the code or description are not
			/// announced.
			/// </summary>
			public int Qty 
			{ 
				get => m_intQty; 
				set 
				{
					m_intQty = value;
					NotifyChanged();
				}
			}

			public ProductChild(string strCode, string strDesc, int intQty)
			{
				ProductCode = strCode;
				ProductDescription = strDesc;
				Qty = intQty;
			}

			public event PropertyChangedEventHandler PropertyChanged;
			
			private void NotifyChanged([CallerMemberName] string strCaller = null)
			{
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
			}

			public void BeginEdit()
			{
				storedValues = BackUp();
			}

			public void CancelEdit()
			{
				// CancelEdit with no earlier BeginEdit, or after EndEdit, changes nothing.
				if (storedValues == null)
					return;

				foreach (KeyValuePair<string, object> item in storedValues)
				{
					// The snapshot is kept after a cancel, so calling CancelEdit again restores
					// the same values. Restoring Qty goes through its setter, which raises
					// PropertyChanged.
					PropertyInfo prop = GetType().GetTypeInfo().DeclaredProperties.FirstOrDefault(p => p.Name == item.Key);
					if (prop != null)
						prop.SetValue(this, item.Value);
				}
			}

			public void EndEdit()
			{
				if(storedValues != null)
				{
					storedValues.Clear();
					storedValues = null;
				}
			}

			protected Dictionary<string, object> BackUp()
			{
				Dictionary<string, object> dictBackup = new Dictionary<string, object>();

				foreach (PropertyInfo prop in GetType().GetTypeInfo().DeclaredProperties)
				{
					// Read-only properties are skipped because CancelEdit could not write them
					// back.
					if (prop.CanWrite)
					{
						dictBackup.Add(prop.Name, prop.GetValue(this));
					}
				}

				return dictBackup;
			}
		}
	}
}
