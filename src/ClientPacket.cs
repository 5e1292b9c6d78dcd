/*
 * Collects received bytes until an end-marker byte arrives, then decodes the bytes between the
 * last start marker before it and that end marker into a string. Trailing bytes are kept for the
 * next packet. Callers pass each received chunk to AddData, check PacketComplete, read DataString,
 * then call Reset so those leftover bytes begin the buffer again.
 */
using System;
using System.Text;

namespace EFTConnectV3
{
	public class ClientPacket
	{
		private string m_szData;

		public byte[] m_arrBytes;

		private byte[] m_arrNextBytes;

		private bool m_bPacketComplete;

		public bool m_bConnected = true;

		private byte m_iEndMarker;

		private byte m_iStartMarker;

		public ClientPacket(byte iEndMarker, byte iStartMarker)
		{
			m_iEndMarker = iEndMarker;
			m_iStartMarker = iStartMarker;
		}

		public string DataString
		{
			get
			{
				if (m_szData == null)
				{
					return string.Empty;
				}
				return m_szData;
			}
			set
			{
				m_szData = value;
			}
		}

		public void AddData(byte[] arrBytes, int lBytesToAdd, TcpServerEx.eEncodingMethod eEncodingMethod)
		{
			AddToArray(arrBytes, ref m_arrBytes, lBytesToAdd);
			if (m_arrBytes == null || m_arrBytes.Length == 0)
			{
				return;
			}
			int endIndex = -1;
			// With no start marker before the end marker, decoding begins at index 0.
			int startIndex = 0;
			int lastIndex = m_arrBytes.Length - 1;
			for (int i = 0; i <= lastIndex; i++)
			{
				if (m_arrBytes[i] == m_iStartMarker)
				{
					// A later start marker overrides an earlier one, so the last one before the
					// end marker wins.
					startIndex = i + 1;
				}
				if (m_arrBytes[i] == m_iEndMarker)
				{
					m_bPacketComplete = true;
					endIndex = i;
					break;
				}
			}
			if (endIndex != -1)
			{
				// The bytes after the end marker start the next packet; Reset keeps them.
				m_arrNextBytes = new byte[lastIndex - endIndex];
				Array.Copy(m_arrBytes, endIndex + 1, m_arrNextBytes, 0, m_arrNextBytes.Length);
				// Worked example: for bytes [S,a,b,E,c], startIndex is 1 and endIndex is 3, so
				// count is 2 and decodes "ab". The next-packet buffer is [c], with length 4-3=1.
				int count = endIndex - startIndex;
				switch (eEncodingMethod)
				{
				case TcpServerEx.eEncodingMethod.eASCii:
					m_szData = Encoding.Default.GetString(m_arrBytes, startIndex, count);
					break;
				case TcpServerEx.eEncodingMethod.eUTF8:
					m_szData = Encoding.UTF8.GetString(m_arrBytes, startIndex, count);
					break;
				default:
					m_szData = Encoding.Default.GetString(m_arrBytes, startIndex, count);
					break;
				}
			}
		}

		public bool PacketComplete => m_bPacketComplete;

		public void Reset()
		{
			m_bPacketComplete = false;
			// Leftover bytes are not scanned here. The next AddData call scans them together with
			// the new data.
			m_arrBytes = m_arrNextBytes;
			m_arrNextBytes = null;
			m_szData = string.Empty;
		}

		private void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
		{
			long offset = 0L;
			if (arrMain != null)
			{
				offset = arrMain.Length;
				// Array.Resize keeps the existing bytes, and the new chunk is then copied in after
				// them at offset.
				Array.Resize(ref arrMain, (int)(offset + lBytesToAdd));
			}
			else
			{
				arrMain = new byte[(int)lBytesToAdd];
			}
			Array.Copy(arrToAdd, 0L, arrMain, offset, lBytesToAdd);
		}
	}
}
