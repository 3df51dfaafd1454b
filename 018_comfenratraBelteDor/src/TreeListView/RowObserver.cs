using System;

namespace com.fenratra.BelteDor.TreeListView
{
    public class RowObserver: IObserver<RowData>
    {
        private IDisposable unsubscriber;
        RowData istrow;
        public RowData Row { get { return istrow; } }
        public RowObserver(RowData row)
        {
            istrow = row;
            row.Obst = this;
          
        }
        public virtual void Subscribe(IObservable<RowData> provider)

        {

            if (provider != null)

                unsubscriber = provider.Subscribe(this);

        }
        public void OnCompleted()
        {
            Unsubscribe();
        }

        public void OnError(Exception error)
        {
          throw new NotSupportedException();
        }

        public void OnNext(RowData value, int index)
        {
            istrow.ListenerUpdate(value,index);
        }
        public virtual void Unsubscribe()

        {

            unsubscriber.Dispose();

        }

        public void OnNext(RowData value)
        {
            throw new NotSupportedException();
        }
    }
}
