namespace BralaZo
{
	/// <summary>
	/// Forwards to-do change notifications to the caller's handler; one helper exists per
	/// subscription.
	/// </summary>
	[System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public sealed class __clsTodos_SinkHelper : BralaZo.__clsTodos
	{
		public BralaZo.__clsTodos_TodoChangedEventHandler m_TodoChangedDelegate;
		public int m_dwCookie;

		/// <summary>
		/// A null delegate makes this a no-op.
		/// </summary>
		public void TodoChanged(string Key, string Value)
		{
			if (m_TodoChangedDelegate != null)
				m_TodoChangedDelegate(Key, Value);
		}

		internal __clsTodos_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_TodoChangedDelegate = null;
		}
	}
}
