/*
 * Sink object passed to Advise by the event provider. NoteChanged forwards the key and value to
 * the stored delegate if one is set, and m_dwCookie keeps the Advise cookie for Unadvise.
 */
namespace BralaZo
{
	[System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public sealed class __clsNotes_SinkHelper : BralaZo.__clsNotes
	{
		public BralaZo.__clsNotes_NoteChangedEventHandler m_NoteChangedDelegate;
		public int m_dwCookie;

		public void NoteChanged(string Key, string Value)
		{
			if (m_NoteChangedDelegate != null)
				m_NoteChangedDelegate(Key, Value);
		}

		internal __clsNotes_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_NoteChangedDelegate = null;
		}
	}
}
