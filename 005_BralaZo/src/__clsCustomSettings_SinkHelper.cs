/*
 * Sink object given to Advise by the event provider. When the COM source raises
 * CustomSettingChanged, it passes the key and value on to the stored delegate, or does nothing if
 * none is set. m_dwCookie holds the Advise cookie.
 */
namespace BralaZo
{
	[System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public sealed class __clsCustomSettings_SinkHelper : BralaZo.__clsCustomSettings
	{
		public BralaZo.__clsCustomSettings_CustomSettingChangedEventHandler m_CustomSettingChangedDelegate;
		public int m_dwCookie;

		public void CustomSettingChanged(string strKey, string strValue)
		{
			if (m_CustomSettingChangedDelegate != null)
				m_CustomSettingChangedDelegate(strKey, strValue);
		}

		internal __clsCustomSettings_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_CustomSettingChangedDelegate = null;
		}
	}
}
