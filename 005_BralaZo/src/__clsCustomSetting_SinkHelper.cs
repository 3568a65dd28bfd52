/*
 * Sink object that the event provider passes to Advise. The COM source calls CustomSettingChanged
 * on it, and it forwards the key to the stored delegate when one is set; m_dwCookie keeps the
 * Advise cookie for the later Unadvise.
 */
namespace BralaZo
{
	[System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public sealed class __clsCustomSetting_SinkHelper : BralaZo.__clsCustomSetting
	{
		public BralaZo.__clsCustomSetting_CustomSettingChangedEventHandler m_CustomSettingChangedDelegate;
		public int m_dwCookie;

		public void CustomSettingChanged(string strKey)
		{
			if (m_CustomSettingChangedDelegate != null)
				m_CustomSettingChangedDelegate(strKey);
		}

		internal __clsCustomSetting_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_CustomSettingChangedDelegate = null;
		}
	}
}
