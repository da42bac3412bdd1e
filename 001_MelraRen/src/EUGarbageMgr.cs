/*
 * Counts calls to Collect and forces a full garbage collection on every 51st call. Also declares a
 * plain attachment record with data bytes, name, size and two string fields.
 */
using System;
using Microsoft.Exchange.WebServices.Data;

namespace MelraRen
{ 
    class EuGarbageMgr
    {
        public static int GCCollect = 0;

        public static void Collect()
        {
            GCCollect++;
            // The count resets after collecting, so calls 51, 102 and so on collect.
            if (GCCollect > 50)
            {
                GC.Collect();
                GCCollect = 0;
            }
        }
    }

    class EuAttachmentRecord
    {
        public byte[] data;
        public string name;
        public string codedata;
        public int size;
        public string code;
    }
}
