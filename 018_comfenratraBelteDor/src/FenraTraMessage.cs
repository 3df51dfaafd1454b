/*
 * Holds one message record with its type, time and text, plus two read-only string forms for
 * display.
 */
using System;

namespace com.fenratra.BelteDor
{
    public class FenraTraMessage
    {
        #region Member Variables

        private FenraTraMessageType messagetype;
        private DateTime time;
        private string message;

        #endregion Member Variables

        #region Constructors

        public FenraTraMessage()
        {
        }

        #endregion Constructors

        #region Public Methods

        public FenraTraMessageType MessageType
        {
            get { return messagetype; }
            set { messagetype = value; }
        }

        public DateTime Time
        {
            get { return time; }
            set { time = value; }
        }

        public string Message
        {
            get { return message; }
            set { message = value; }
        }

        public string STRtime
        {
            // The time comes before the date, joined by a space, and both use the current
            // culture's formats.
            get { return this.time.ToLongTimeString() + " " + this.time.ToShortDateString(); }
        }

        public string STRxplmMessageType
        {
            // Yields the enum member's name, or its number if the value matches no named member.
            get { return this.MessageType.ToString(); }
        }

        #endregion Public Methods
    }
}
