using System;

namespace DataGateway
{
    /// <summary>
    /// Tells the handlers of User.OnUserChange which row changed, the object that was saved
    /// and how it changed.
    /// </summary>
    public class ItemEventArgs : EventArgs
    {
        private int id;
        public int Id
        {
            get { return id; }
        }

        private object item;
        public object Item
        {
            get { return item; }
        }

        private ChangeTypeEnum changeType;
        public ChangeTypeEnum ChangeType
        {
            get { return changeType; }
        }

        public ItemEventArgs(int id, object item, ChangeTypeEnum changeType)
        {
            this.id = id;
            this.item = item;
            this.changeType = changeType;
        }

        public enum ChangeTypeEnum
        {
            Insert,
            Update,
            Delete
        }
    }
}
