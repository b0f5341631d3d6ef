/*
 * Carries the new dirty-flag value that FileSet passes to FileSetModified subscribers whenever its
 * Modified property changes.
 */
using System;

namespace Callerel.DataBatcherModuleItf
{
	public sealed class FileSetModifiedEventArgs : EventArgs
	{
		private bool m_modified;
		
		internal FileSetModifiedEventArgs(bool modified)
		{
			m_modified = modified;
		}
		
		public bool Modified
		{
			get
			{
				return m_modified;
			}
		}
	}
}
