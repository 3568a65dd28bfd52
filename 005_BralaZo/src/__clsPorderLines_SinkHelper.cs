/*
 * Sink object advised by the event provider. LineChanged forwards the key and value to the stored
 * delegate if one is set, and m_dwCookie holds the Advise cookie for Unadvise.
 */
namespace BralaZo
{
	[System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public sealed class __clsPorderLines_SinkHelper : BralaZo.__clsPorderLines
	{
		public BralaZo.__clsPorderLines_LineChangedEventHandler m_LineChangedDelegate;
		public int m_dwCookie;

		public void LineChanged(string Key, string Value)
		{
			if (m_LineChangedDelegate != null)
				m_LineChangedDelegate(Key, Value);
		}

		internal __clsPorderLines_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_LineChangedDelegate = null;
		}
	}
}
