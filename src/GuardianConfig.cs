/*
 * Reads the merchant name, four address lines and a phone number from a fixed XML file. The
 * properties return an empty string for any value that was not loaded.
 */
using System;
using System.Xml;

namespace EFTConnectV3
{
	public class GuardianConfig
	{
		private string m_szMerchantName;

		private string m_szAddress1;

		private string m_szAddress2;

		private string m_szAddress3;

		private string m_szAddress4;

		private string m_szPhoneNumber;

		public string Address1 => m_szAddress1 ?? string.Empty;

		public string Address2 => m_szAddress2 ?? string.Empty;

		public string Address3 => m_szAddress3 ?? string.Empty;

		public string Address4 => m_szAddress4 ?? string.Empty;

		public string PhoneNumber => m_szPhoneNumber ?? string.Empty;

		public string MerchantName => m_szMerchantName ?? string.Empty;

		/// <summary>
		/// Returns false if the file is absent or fails to load. In that case no field is changed,
		/// so values from an earlier successful call stay in place. Setting XmlResolver to null
		/// stops the document from resolving external resources. Each value comes from the
		/// TillInformation element under CommonConfig.
		/// </summary>
		public bool LoadConfig()
		{
			bool result = false;
			string szConfigFile = "C:\\SagePay\\Guardian\\config\\guardianconfig.xml";
			if (Utilities.FileExists(szConfigFile))
			{
				XmlDocument xmlDocument = new XmlDocument();
				xmlDocument.XmlResolver = null;
				try
				{
					xmlDocument.Load(szConfigFile);
					result = true;
				}
				catch (Exception)
				{
					result = false;
				}
				if (result)
				{
					m_szMerchantName = Utilities.GetXMLValue(xmlDocument, "CommonConfig", "TillInformation", "MerchantName");
					m_szAddress1 = Utilities.GetXMLValue(xmlDocument, "CommonConfig", "TillInformation", "Address1");
					m_szAddress2 = Utilities.GetXMLValue(xmlDocument, "CommonConfig", "TillInformation", "Address2");
					m_szAddress3 = Utilities.GetXMLValue(xmlDocument, "CommonConfig", "TillInformation", "Address3");
					m_szAddress4 = Utilities.GetXMLValue(xmlDocument, "CommonConfig", "TillInformation", "Address4");
					m_szPhoneNumber = Utilities.GetXMLValue(xmlDocument, "CommonConfig", "TillInformation", "PhoneNumber");
				}
			}
			return result;
		}
	}
}
