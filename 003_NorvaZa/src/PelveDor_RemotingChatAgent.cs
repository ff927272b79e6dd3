using System;

namespace PelveDor_RemotingChatAgent {
    /// <summary>
    /// A chat contact's state on the Chat Server, as IDDaemonChatPlugin.GetContactStatus returns it.
    /// </summary>
    public enum UserStatus
    {
        Offline = 0,
        Online = 1,
    }

    /// <summary>
    /// Tells which contact logged on or off the Chat Server and its new status.
    /// </summary>
    public class UserStatusChangedEventArgs : EventArgs
    {
        public UserStatusChangedEventArgs(int contactID, UserStatus status)
        {
            ContactID = contactID;
            Status = status;
        }

        public int ContactID { get; private set; }
        public UserStatus Status { get; private set; }
    }
}
