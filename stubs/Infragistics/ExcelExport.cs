// Stand-in for Infragistics.Win.UltraWinGrid.ExcelExport, written for 004_ValtatiaIPManager:
// writes the grid's shown rows and visible columns to a real .xlsx workbook through ClosedXML.
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using ClosedXML.Excel;

namespace Infragistics.Win.UltraWinGrid.ExcelExport
{
	public class UltraGridExcelExporter : Component
	{
		public UltraGridExcelExporter() { }
		public UltraGridExcelExporter(IContainer icContainer) { icContainer?.Add(this); }

		/// <summary>One sheet: a header row of the visible columns' captions, then one row per shown grid row.</summary>
		public void Export(UltraGrid ugGrid, string strFileName)
		{
			DataGridViewColumn[] adgcColumns = ugGrid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).ToArray();
			// Read from the shown list itself: a new BindingSource over it would reset the grid's row filter under Mono.
			PropertyDescriptorCollection pdcProperties = ListBindingHelper.GetListItemProperties(ugGrid.ShownItems);

			using (XLWorkbook xwbBook = new XLWorkbook())
			{
				IXLWorksheet xwsSheet = xwbBook.Worksheets.Add("Sheet1");
				for (int intCol = 0; intCol < adgcColumns.Length; intCol++)
				{
					xwsSheet.Cell(1, intCol + 1).Value = adgcColumns[intCol].HeaderText;
				}
				int intRow = 2;
				foreach (object objItem in ugGrid.ShownItems)
				{
					for (int intCol = 0; intCol < adgcColumns.Length; intCol++)
					{
						PropertyDescriptor pdProperty = pdcProperties.Find(adgcColumns[intCol].DataPropertyName, true);
						object objValue = pdProperty?.GetValue(objItem);
						if (objValue != null && objValue != DBNull.Value) xwsSheet.Cell(intRow, intCol + 1).Value = objValue;
					}
					intRow++;
				}
				xwbBook.SaveAs(strFileName);
			}
		}
	}
}
