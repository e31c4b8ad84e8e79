using System;
using Restore.UIControls;

namespace RBRestoreControl
{
	public partial class rbRestoreControl
	{
		/// <summary>
		/// The window works on the catalog it is given: one the restore program decrypted (backup.mdb) is an Access
		/// catalog whatever DBType the settings hold, and the control's own queries read it too (Manager.DBPath).
		/// </summary>
		private void UseGivenCatalog()
		{
			if (_DBPath != null && _DBPath.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase))
			{
				Manager.DBType = Manager.AccessType.Access;
				Manager.DBPath = _DBPath;
			}
		}
	}
}
