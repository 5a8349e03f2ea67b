/*
 * Turns Outlook interop objects into MAPI33 interfaces by taking the COM IUnknown pointer behind
 * each object's MAPIOBJECT property and casting it, and turns plain integers into MAPI33 tags.
 */
using System;

using MAPI33;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Outlook;

namespace Mapi33Util
{
    public class MapiUtil
    {
        public static MAPI33.IMessage getMessage(Microsoft.Office.Interop.Outlook.MailItem mail, MAPI33.IMAPISession session)
        {
            // Marshal.GetIUnknownForObject gives the IUnknown pointer of the COM object behind
            // MAPIOBJECT, and the cast below hands that pointer to MAPI33.
            IntPtr ptr = Marshal.GetIUnknownForObject(mail.MAPIOBJECT);
            return (MAPI33.IMessage)ptr;
        }

        public static MAPI33.IMAPISession getSession(Microsoft.Office.Interop.Outlook.NameSpace outlookSession)
        {
            IntPtr ptr = Marshal.GetIUnknownForObject(outlookSession.MAPIOBJECT);
            return (MAPI33.IMAPISession)ptr;
        }

        public static MAPI33.Tags getTagForNr(int nr)
        {
            // Plain enum cast, so any int is accepted, including values with no named Tags member.
            return (MAPI33.Tags)nr;

        }
    }
}
