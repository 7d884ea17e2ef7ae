/*
 * Holds one message with its type and time, plus read-only strings for display built from those
 * values.
 */
using System;

namespace com.fenratra.BelteDor
{
    public class FenraTraMessage
    {
        private FenraTraMessageType messagetype;
        public FenraTraMessageType MessageType
        {
            get { return messagetype; }
            set { messagetype = value; }
        }

        private DateTime time;
        public DateTime Time
        {
            get { return time; }
            set { time = value; }
        }

        private string message;
        public string Message
        {
            get { return message; }
            set { message = value; }
        }

        /// <summary>
        /// Long time first, then short date, both in the current culture's format.
        /// </summary>
        public String STRtime { get{ return time.ToLongTimeString() + " " + time.ToShortDateString();} }
        public String STRxplmMessageType { get { return MessageType.ToString(); } }

    }
}
