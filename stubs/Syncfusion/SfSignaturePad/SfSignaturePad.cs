// Stand-in for Syncfusion's SfSignaturePad (Syncfusion is not served here), written from the app's
// code (Save, then read ImageSource as a StreamImageSource): a plain Xamarin.Forms view that records
// the strokes drawn on it (its PanGestureRecognizer; a pan is one stroke). Save draws the strokes black
// on white into a PNG and makes ImageSource that image; with nothing drawn ImageSource stays null.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Xamarin.Forms;

namespace Syncfusion.XForms.SignaturePad
{
	public class SfSignaturePad : ContentView
	{
		#region Fields
		private readonly List<List<Point>> m_lstStrokes = new List<List<Point>>();
		private List<Point> m_lstCurrent;
		private Point m_pntStart;
		#endregion

		#region Constructor
		public SfSignaturePad()
		{
			BackgroundColor = Color.White;
			PanGestureRecognizer pgrPan = new PanGestureRecognizer();
			pgrPan.PanUpdated += Pan_PanUpdated;
			GestureRecognizers.Add(pgrPan);
		}
		#endregion

		#region Properties
		/// <summary>
		/// The PNG of the strokes as of the last Save (null when nothing was drawn).
		/// </summary>
		public ImageSource ImageSource { get; private set; }

		/// <summary>
		/// The strokes drawn, each a list of points in the pad's coordinates.
		/// </summary>
		public IList<List<Point>> Strokes
		{
			get { return m_lstStrokes; }
		}
		#endregion

		#region Drawing
		private void Pan_PanUpdated(object sender, PanUpdatedEventArgs e)
		{
			switch (e.StatusType)
			{
				case GestureStatus.Started:
					m_pntStart = new Point(Width / 2, Height / 2);
					m_lstCurrent = new List<Point> { m_pntStart };
					m_lstStrokes.Add(m_lstCurrent);
					break;
				case GestureStatus.Running:
					m_lstCurrent?.Add(new Point(m_pntStart.X + e.TotalX, m_pntStart.Y + e.TotalY));
					break;
				default:
					m_lstCurrent = null;
					break;
			}
		}

		/// <summary>
		/// Renders the strokes into a PNG (the pad's size, or 300 x 150 before it is laid out).
		/// </summary>
		public void Save()
		{
			if (m_lstStrokes.All(s => s.Count == 0))
			{
				ImageSource = null;
				return;
			}
			int intWidth = Width > 0 ? (int)Width : 300;
			int intHeight = Height > 0 ? (int)Height : (HeightRequest > 0 ? (int)HeightRequest : 150);
			bool[,] arrInk = new bool[intWidth, intHeight];
			foreach (List<Point> lstStroke in m_lstStrokes)
			{
				for (int intPoint = 0; intPoint < lstStroke.Count; intPoint++)
				{
					Point pntFrom = lstStroke[intPoint];
					Point pntTo = intPoint + 1 < lstStroke.Count ? lstStroke[intPoint + 1] : pntFrom;
					int intSteps = (int)Math.Max(1, Math.Ceiling(pntFrom.Distance(pntTo)));
					for (int intStep = 0; intStep <= intSteps; intStep++)
					{
						double dblX = pntFrom.X + (pntTo.X - pntFrom.X) * intStep / intSteps;
						double dblY = pntFrom.Y + (pntTo.Y - pntFrom.Y) * intStep / intSteps;
						for (int intDx = -1; intDx <= 1; intDx++)
						{
							for (int intDy = -1; intDy <= 1; intDy++)
							{
								int intX = (int)dblX + intDx;
								int intY = (int)dblY + intDy;
								if (intX >= 0 && intX < intWidth && intY >= 0 && intY < intHeight)
								{
									arrInk[intX, intY] = true;
								}
							}
						}
					}
				}
			}
			byte[] arrPng = EncodePng(arrInk, intWidth, intHeight);
			ImageSource = ImageSource.FromStream(() => new MemoryStream(arrPng));
		}
		#endregion

		#region PNG
		/// <summary>
		/// An 8-bit greyscale PNG: ink black, the rest white.
		/// </summary>
		private static byte[] EncodePng(bool[,] arrInk, int intWidth, int intHeight)
		{
			byte[] arrRaw = new byte[(intWidth + 1) * intHeight];
			for (int intY = 0; intY < intHeight; intY++)
			{
				int intRow = intY * (intWidth + 1);
				arrRaw[intRow] = 0;
				for (int intX = 0; intX < intWidth; intX++)
				{
					arrRaw[intRow + 1 + intX] = arrInk[intX, intY] ? (byte)0 : (byte)255;
				}
			}
			using (MemoryStream mstPng = new MemoryStream())
			{
				mstPng.Write(new byte[] { 137, 80, 78, 71, 13, 10, 26, 10 }, 0, 8);
				byte[] arrHeader = new byte[13];
				WriteUInt32(arrHeader, 0, (uint)intWidth);
				WriteUInt32(arrHeader, 4, (uint)intHeight);
				arrHeader[8] = 8;
				arrHeader[9] = 0;
				WriteChunk(mstPng, "IHDR", arrHeader);
				using (MemoryStream mstData = new MemoryStream())
				{
					using (ZLibStream zlsStream = new ZLibStream(mstData, CompressionLevel.Optimal, true))
					{
						zlsStream.Write(arrRaw, 0, arrRaw.Length);
					}
					WriteChunk(mstPng, "IDAT", mstData.ToArray());
				}
				WriteChunk(mstPng, "IEND", new byte[0]);
				return mstPng.ToArray();
			}
		}

		private static void WriteUInt32(byte[] arrBuffer, int intOffset, uint uintValue)
		{
			arrBuffer[intOffset] = (byte)(uintValue >> 24);
			arrBuffer[intOffset + 1] = (byte)(uintValue >> 16);
			arrBuffer[intOffset + 2] = (byte)(uintValue >> 8);
			arrBuffer[intOffset + 3] = (byte)uintValue;
		}

		private static void WriteChunk(Stream stmPng, string strType, byte[] arrData)
		{
			byte[] arrLength = new byte[4];
			WriteUInt32(arrLength, 0, (uint)arrData.Length);
			stmPng.Write(arrLength, 0, 4);
			byte[] arrTypeAndData = new byte[4 + arrData.Length];
			for (int intChar = 0; intChar < 4; intChar++)
			{
				arrTypeAndData[intChar] = (byte)strType[intChar];
			}
			Array.Copy(arrData, 0, arrTypeAndData, 4, arrData.Length);
			stmPng.Write(arrTypeAndData, 0, arrTypeAndData.Length);
			byte[] arrCrc = new byte[4];
			WriteUInt32(arrCrc, 0, Crc32(arrTypeAndData));
			stmPng.Write(arrCrc, 0, 4);
		}

		private static uint Crc32(byte[] arrData)
		{
			uint uintCrc = 0xFFFFFFFF;
			foreach (byte bytValue in arrData)
			{
				uintCrc ^= bytValue;
				for (int intBit = 0; intBit < 8; intBit++)
				{
					uintCrc = (uintCrc & 1) != 0 ? (uintCrc >> 1) ^ 0xEDB88320 : uintCrc >> 1;
				}
			}
			return ~uintCrc;
		}
		#endregion
	}
}
