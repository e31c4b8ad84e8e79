using System;
using System.Collections;

namespace VssLibrary
{
    internal static class VssDetail
    {
        /// <summary>Returns true if <paramref name="strWriterId"/> is among the selected writer ids.</summary>
        public static bool CheckSelectedWriterIds(string strWriterId, ArrayList arrWriters)
        {
            Guid id = new Guid(strWriterId);
            foreach (string item in arrWriters)
            {
                Guid selected;
                if (Guid.TryParse(item, out selected) && selected == id)
                    return true;
            }
            return false;
        }
    }
}
