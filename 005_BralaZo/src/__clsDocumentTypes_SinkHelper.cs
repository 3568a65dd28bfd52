/*
 * Sink object advised by the event provider for three callbacks. Each instance has only one
 * delegate field set, the one for the event it was added for. The other callbacks on it find null
 * and return.
 */
namespace BralaZo
{
	[System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public sealed class __clsDocumentTypes_SinkHelper : BralaZo.__clsDocumentTypes
	{
		public BralaZo.__clsDocumentTypes_DocumentTypesReadBeforeEventHandler m_DocumentTypesReadBeforeDelegate;
		public BralaZo.__clsDocumentTypes_DocumentTypesReadCompletedEventHandler m_DocumentTypesReadCompletedDelegate;
		public BralaZo.__clsDocumentTypes_DocumentTypeChangedEventHandler m_DocumentTypeChangedDelegate;
		public int m_dwCookie;

		/// <summary>
		/// Cancel is passed by reference, so a value the handler sets is returned to the COM
		/// caller.
		/// </summary>
		public void DocumentTypesReadBefore(ref bool Cancel)
		{
			if (m_DocumentTypesReadBeforeDelegate != null)
				m_DocumentTypesReadBeforeDelegate(ref Cancel);
		}

		/// <summary>
		/// Forwards the completion notice with no arguments, only when this helper was added for
		/// that event.
		/// </summary>
		public void DocumentTypesReadCompleted()
		{
			if (m_DocumentTypesReadCompletedDelegate != null)
				m_DocumentTypesReadCompletedDelegate();
		}

		/// <summary>
		/// Passes the key and value through when this helper was added for DocumentTypeChanged.
		/// </summary>
		public void DocumentTypeChanged(string Key, string Value)
		{
			if (m_DocumentTypeChangedDelegate != null)
				m_DocumentTypeChangedDelegate(Key, Value);
		}

		internal __clsDocumentTypes_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_DocumentTypesReadBeforeDelegate = null;
			this.m_DocumentTypesReadCompletedDelegate = null;
			this.m_DocumentTypeChangedDelegate = null;
		}
	}
}
