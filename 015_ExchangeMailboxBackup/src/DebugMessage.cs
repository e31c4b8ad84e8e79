/*
 * Wraps a trace level and its text in a message that cannot be changed after it is built. Trace is
 * the only way to create one, because the constructor is private. MessageType turns the level into
 * its display word.
 */
using System;
using System.Collections.Generic;

namespace Exchange.Mailbox.Backup
{
    public enum TraceType{INFO = 0, ERROR, DEBUG, VERBOSE}
    
    public class DebugMessage
    {
        
        private TraceType m_Type;
        private String m_Message;

        static Dictionary<TraceType, string> m_TraceTypeText = new Dictionary<TraceType, string>()
        {
           {TraceType.INFO, "Information"},
           {TraceType.ERROR, "Error"},
           {TraceType.DEBUG, "Debug"},
           {TraceType.VERBOSE, "Verbose"}

        };

        public static DebugMessage Trace(TraceType tp , String msg) {

            return new DebugMessage(tp, msg);
        
        }

        private DebugMessage(TraceType tp, String msg) {
            m_Type = tp;
            m_Message = msg;
        }
        
        public String MessageType {
            // Every TraceType member has an entry in the static table, so only a value cast from
            // an out-of-range integer would throw KeyNotFoundException here.
            get { return m_TraceTypeText[m_Type] ; }
        }

        public String Message { 
            get { return m_Message; }
        }

    }

}
