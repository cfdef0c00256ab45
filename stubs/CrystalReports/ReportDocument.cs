// Stand-in for the Crystal Reports runtime (CrystalDecisions.CrystalReports.Engine / CrystalDecisions.Shared),
// which is Windows-only and served by no registry. Only the members that 009's CrystalReports wrapper calls
// are here. A report file is plain XML:
//   <Report Name="..." PageTitle="...">
//     <Header>  <Line> items </Line> ... </Header>       printed once, fields read from the first data row
//     <Details> <Column Name="DataColumn" Header="..." Width="points" Align="Left|Right" Format=".NET format" /> ... </Details>
//     <Footer>  <Line> items </Line> ... </Footer>        printed once after the rows
//   </Report>
// Line items: <Text Name="Text1">literal</Text> (a text object), <Field Name="DataColumn" Format="..."/>,
// <Parameter Name="..."/> (a parameter field), <Formula Name="...">formula text</Formula>, <Sum Name="DataColumn" Format="..."/>.
// Export writes a real PDF (PdfSharpCore) of the text objects, parameters, formulas and data rows.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using CrystalDecisions.Shared;
using PdfSharpCore.Drawing;
using PdfSharpCore.Pdf;

namespace CrystalDecisions.Shared
{
	/// <summary>
	/// Imitates the Crystal Reports engine over an XML layout, and Load must come first. Load reads
	/// the Text, Formula and Parameter names into lookups whose names match regardless of case.
	/// ExportToStream needs a value for each declared parameter. It then renders the title, header
	/// lines, one row per data row, and footer lines top to bottom, adding pages as needed. It
	/// returns the PDF rewound to position zero.
	/// </summary>
	public enum ExportFormatType
	{
		PortableDocFormat = 5
	}
}

namespace CrystalDecisions.CrystalReports.Engine
{
	public class ReportObject
	{
		public string Name { get; internal set; }
	}

	public class TextObject : ReportObject
	{
		public string Text { get; set; }
	}

	public class ReportObjects
	{
		internal readonly Dictionary<string, ReportObject> m_dicObjects = new Dictionary<string, ReportObject>(StringComparer.OrdinalIgnoreCase);

		public ReportObject this[string strName]
		{
			get
			{
				if (!m_dicObjects.TryGetValue(strName, out ReportObject roObject))
					throw new ArgumentException("Invalid report object name: " + strName);
				return roObject;
			}
		}
	}

	public class ReportDefinition
	{
		public ReportObjects ReportObjects { get; } = new ReportObjects();
	}

	public class FormulaFieldDefinition
	{
		public string Name { get; internal set; }
		public string Text { get; set; }
	}

	public class FormulaFieldDefinitions
	{
		internal readonly Dictionary<string, FormulaFieldDefinition> m_dicFormulas = new Dictionary<string, FormulaFieldDefinition>(StringComparer.OrdinalIgnoreCase);

		public FormulaFieldDefinition this[string strName]
		{
			get
			{
				if (!m_dicFormulas.TryGetValue(strName, out FormulaFieldDefinition ffdFormula))
					throw new ArgumentException("Invalid formula field name: " + strName);
				return ffdFormula;
			}
		}
	}

	public class DataDefinition
	{
		public FormulaFieldDefinitions FormulaFields { get; } = new FormulaFieldDefinitions();
	}

	public class ReportDocument : IDisposable
	{
		#region Variables
		private XElement m_xeReport;
		private DataTable m_dtData;
		private readonly Dictionary<string, object> m_dicParameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
		private readonly HashSet<string> m_hsParameterNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		#endregion

		#region Properties
		public ReportDefinition ReportDefinition { get; private set; } = new ReportDefinition();
		public DataDefinition DataDefinition { get; private set; } = new DataDefinition();
		public string FileName { get; private set; }
		#endregion

		#region Methods
		public void Load(string strFileName)
		{
			if (!File.Exists(strFileName))
				throw new FileNotFoundException("Load report failed: " + strFileName, strFileName);
			// Reads an XML layout, whereas the Crystal runtime opens compiled .rpt report files.
			m_xeReport = XElement.Load(strFileName);
			FileName = strFileName;
			ReportDefinition = new ReportDefinition();
			DataDefinition = new DataDefinition();
			m_hsParameterNames.Clear();
			m_dicParameters.Clear();
			foreach (XElement xeItem in m_xeReport.Descendants())
			{
				string strName = (string)xeItem.Attribute("Name");
				switch (xeItem.Name.LocalName)
				{
					case "Text":
						ReportDefinition.ReportObjects.m_dicObjects[strName] = new TextObject { Name = strName, Text = xeItem.Value };
						break;
					case "Formula":
						DataDefinition.FormulaFields.m_dicFormulas[strName] = new FormulaFieldDefinition { Name = strName, Text = xeItem.Value };
						break;
					case "Parameter":
						m_hsParameterNames.Add(strName);
						break;
				}
			}
		}

		public void SetDataSource(DataSet dsSource)
		{
			CheckLoaded();
			// Only the first table is used and the rest of the set is ignored, unlike Crystal,
			// which matches the set's tables to the report's tables by name.
			m_dtData = dsSource.Tables.Count > 0 ? dsSource.Tables[0] : null;
		}

		public void SetParameterValue(string strName, object objValue)
		{
			CheckLoaded();
			if (!m_hsParameterNames.Contains(strName))
				throw new ArgumentException("Invalid parameter field name: " + strName);
			m_dicParameters[strName] = objValue;
		}

		public Stream ExportToStream(ExportFormatType eftFormat)
		{
			CheckLoaded();
			foreach (string strName in m_hsParameterNames)
			{
				if (!m_dicParameters.ContainsKey(strName))
					throw new InvalidOperationException("Missing parameter values: " + strName);
			}
			MemoryStream msResult = new MemoryStream();
			Render().Save(msResult, false);
			msResult.Position = 0;
			return msResult;
		}

		private void CheckLoaded()
		{
			if (m_xeReport == null)
				throw new InvalidOperationException("Report not loaded.");
		}

		public void Close()
		{
			m_xeReport = null;
			m_dtData = null;
		}

		public void Dispose()
		{
			Close();
		}
		#endregion

		#region Rendering
		private const double MARGIN = 40;
		private const double LINE_HEIGHT = 14;

		private PdfDocument Render()
		{
			PdfDocument pdDocument = new PdfDocument();
			pdDocument.Info.Title = (string)m_xeReport.Attribute("Name") ?? Path.GetFileNameWithoutExtension(FileName);
			XFont xfFont = new XFont("DejaVu Sans", 9);
			XFont xfBold = new XFont("DejaVu Sans", 9, XFontStyle.Bold);
			PdfPage ppPage = null;
			XGraphics xgGraphics = null;
			double dblY = 0;

			void NewPage()
			{
				xgGraphics?.Dispose();
				ppPage = pdDocument.AddPage();
				xgGraphics = XGraphics.FromPdfPage(ppPage);
				dblY = MARGIN;
			}

			void NextLine()
			{
				dblY += LINE_HEIGHT;
				if (dblY > ppPage.Height.Point - MARGIN)
					NewPage();
			}

			NewPage();
			DataRow drFirst = m_dtData != null && m_dtData.Rows.Count > 0 ? m_dtData.Rows[0] : null;
			string strTitle = (string)m_xeReport.Attribute("PageTitle");
			if (!string.IsNullOrEmpty(strTitle))
			{
				xgGraphics.DrawString(strTitle, new XFont("DejaVu Sans", 14, XFontStyle.Bold), XBrushes.Black, new XPoint(MARGIN, dblY));
				NextLine();
				NextLine();
			}

			foreach (XElement xeLine in m_xeReport.Elements("Header").Elements("Line"))
			{
				xgGraphics.DrawString(LineText(xeLine, drFirst), xfFont, XBrushes.Black, new XPoint(MARGIN, dblY));
				NextLine();
			}

			List<XElement> lstColumns = m_xeReport.Elements("Details").Elements("Column").ToList();
			if (lstColumns.Count > 0)
			{
				NextLine();
				DrawRow(xgGraphics, xfBold, lstColumns, xeColumn => (string)xeColumn.Attribute("Header") ?? (string)xeColumn.Attribute("Name"), dblY);
				NextLine();
				if (m_dtData != null)
				{
					foreach (DataRow drRow in m_dtData.Rows)
					{
						DrawRow(xgGraphics, xfFont, lstColumns, xeColumn => FormatValue(ColumnValue(drRow, (string)xeColumn.Attribute("Name")), (string)xeColumn.Attribute("Format")), dblY);
						NextLine();
					}
				}
				NextLine();
			}

			foreach (XElement xeLine in m_xeReport.Elements("Footer").Elements("Line"))
			{
				xgGraphics.DrawString(LineText(xeLine, drFirst), xfFont, XBrushes.Black, new XPoint(MARGIN, dblY));
				NextLine();
			}
			xgGraphics.Dispose();
			return pdDocument;
		}

		private static void DrawRow(XGraphics xgGraphics, XFont xfFont, List<XElement> lstColumns, Func<XElement, string> fnText, double dblY)
		{
			double dblX = MARGIN;
			foreach (XElement xeColumn in lstColumns)
			{
				double dblWidth = double.Parse((string)xeColumn.Attribute("Width") ?? "80", CultureInfo.InvariantCulture);
				string strText = fnText(xeColumn) ?? "";
				if (string.Equals((string)xeColumn.Attribute("Align"), "Right", StringComparison.OrdinalIgnoreCase))
				{
					double dblTextWidth = xgGraphics.MeasureString(strText, xfFont).Width;
					xgGraphics.DrawString(strText, xfFont, XBrushes.Black, new XPoint(dblX + dblWidth - 4 - dblTextWidth, dblY));
				}
				else
				{
					xgGraphics.DrawString(strText, xfFont, XBrushes.Black, new XPoint(dblX, dblY));
				}
				dblX += dblWidth;
			}
		}

		private string LineText(XElement xeLine, DataRow drFirst)
		{
			List<string> lstParts = new List<string>();
			foreach (XElement xeItem in xeLine.Elements())
			{
				string strName = (string)xeItem.Attribute("Name");
				string strFormat = (string)xeItem.Attribute("Format");
				switch (xeItem.Name.LocalName)
				{
					case "Text":
						lstParts.Add(((TextObject)ReportDefinition.ReportObjects[strName]).Text);
						break;
					case "Field":
						lstParts.Add(FormatValue(ColumnValue(drFirst, strName), strFormat));
						break;
					case "Parameter":
						lstParts.Add(FormatValue(m_dicParameters.TryGetValue(strName, out object objValue) ? objValue : null, strFormat));
						break;
					case "Formula":
						lstParts.Add(EvaluateFormula(DataDefinition.FormulaFields[strName].Text));
						break;
					case "Sum":
						decimal decSum = 0;
						if (m_dtData != null)
						{
							foreach (DataRow drRow in m_dtData.Rows)
							{
								object objCell = ColumnValue(drRow, strName);
								if (objCell != null && !(objCell is DBNull))
									decSum += Convert.ToDecimal(objCell, CultureInfo.InvariantCulture);
							}
						}
						lstParts.Add(FormatValue(decSum, strFormat));
						break;
				}
			}
			return string.Join(" ", lstParts.Where(strPart => !string.IsNullOrEmpty(strPart)));
		}

		private static object ColumnValue(DataRow drRow, string strColumn)
		{
			if (drRow == null || !drRow.Table.Columns.Contains(strColumn))
				return null;
			return drRow[strColumn];
		}

		private static string FormatValue(object objValue, string strFormat)
		{
			if (objValue == null || objValue is DBNull)
				return "";
			if (!string.IsNullOrEmpty(strFormat) && objValue is IFormattable ifValue)
				return ifValue.ToString(strFormat, CultureInfo.InvariantCulture);
			return Convert.ToString(objValue, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Evaluates the plain string formulas a report holds: string literals ("..." or '...', quotes
		/// doubled inside), Chr(n)/ChrW(n), joined with + or &amp;. Anything else is shown as written.
		/// </summary>
		internal static string EvaluateFormula(string strFormula)
		{
			StringBuilder sbResult = new StringBuilder();
			string strText = strFormula ?? "";
			int intPos = 0;
			while (intPos < strText.Length)
			{
				char chCurrent = strText[intPos];
				if (char.IsWhiteSpace(chCurrent) || chCurrent == '+' || chCurrent == '&')
				{
					intPos++;
				}
				else if (chCurrent == '"' || chCurrent == '\'')
				{
					intPos++;
					while (intPos < strText.Length)
					{
						if (strText[intPos] == chCurrent)
						{
							if (intPos + 1 < strText.Length && strText[intPos + 1] == chCurrent)
							{
								sbResult.Append(chCurrent);
								intPos += 2;
								continue;
							}
							intPos++;
							break;
						}
						sbResult.Append(strText[intPos]);
						intPos++;
					}
				}
				else
				{
					System.Text.RegularExpressions.Match mChr = System.Text.RegularExpressions.Regex.Match(strText.Substring(intPos), @"^ChrW?\s*\(\s*(\d+)\s*\)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
					// Any text other than quoted literals, Chr/ChrW and the joining signs makes
					// the whole formula print as written. Crystal instead evaluates its full
					// formula language.
					if (!mChr.Success)
						return strFormula;
					sbResult.Append((char)int.Parse(mChr.Groups[1].Value, CultureInfo.InvariantCulture));
					intPos += mChr.Length;
				}
			}
			return sbResult.ToString().Replace("\r\n", " ").Replace('\r', ' ').Replace('\n', ' ');
		}
		#endregion
	}
}
