/*
 * Binds one RowData to a RowObservable. The constructor stores this observer on the row through
 * Obst. After Subscribe, indexed updates from other rows are forwarded to this row's
 * ListenerUpdate, and completion unsubscribes it.
 */
using System;

namespace com.fenratra.BelteDor.TreeListView
{
    public class RowObserver: IObserver<RowData>
    {
        private IDisposable unsubscriber;
        RowData observedRow;
        public RowData Row { get { return observedRow; } }
        public RowObserver(RowData row)
        {
            observedRow = row;
            row.Obst = this;
          
        }
        public virtual void Subscribe(IObservable<RowData> provider)

        {

            // A null provider is ignored, which leaves unsubscriber unassigned.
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

        /// <summary>
        /// RowObservable.ListenerUpdate calls this indexed overload, not the single-argument OnNext
        /// from IObserver.
        /// </summary>
        public void OnNext(RowData value, int index)
        {
            observedRow.ListenerUpdate(value,index);
        }
        public virtual void Unsubscribe()

        {

            // This assumes Subscribe ran earlier with a non-null provider, because only Subscribe
            // assigns unsubscriber.
            unsubscriber.Dispose();

        }

        public void OnNext(RowData value)
        {
            throw new NotSupportedException();
        }
    }
}
