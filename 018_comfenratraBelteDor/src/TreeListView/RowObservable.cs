/*
 * Links the rows of a tree list so that a change in one row reaches every other subscribed row.
 * Each RowObserver subscribes here. ListenerUpdate broadcasts a row and an index to all other
 * observers. GetTwinDocuments gathers the current documents of subscribed rows into a cached
 * collection that is rebuilt after each new subscription. EndSubscription completes every observer
 * and empties the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.TreeListView
{
    public class RowObservable : IObservable<RowData>
    {
        private readonly List<IObserver<RowData>> observers;
        private IXPlmDocumentCollection BackUpTwins { get; set; }

        public RowObservable()
        {
            observers = new List<IObserver<RowData>>();
        }

        public IDisposable Subscribe(IObserver<RowData> observer)
        {
            observers.Add(observer);
            // Dropping the cache makes the next GetTwinDocuments call rebuild it, so the newly
            // subscribed row's document is included.
            BackUpTwins = null;
            return new Unsubscriber(observers, observer);
        }

        class Unsubscriber : IDisposable
        {
            private List<IObserver<RowData>> m_observers;
            private IObserver<RowData> m_observer;

            public Unsubscriber(List<IObserver<RowData>> observers, IObserver<RowData> observer)
            {
                this.m_observers = observers;
                this.m_observer = observer;
            }

            /// <summary>
            /// The membership check makes a second Dispose, or a Dispose after EndSubscription, do
            /// nothing.
            /// </summary>
            public void Dispose()
            {
                if (m_observer != null && m_observers.Contains(m_observer))
                    m_observers.Remove(m_observer);
            }
        }
        public IXPlmDocumentCollection GetTwinDocuments()

        {

            // Later calls return the same collection until a new Subscribe clears it. Rows without
            // a document are left out.
            if (BackUpTwins != null)
                return BackUpTwins;
            BackUpTwins = new CXPlmDocumentCollection();
            // The loop casts every subscriber to RowObserver, so only RowObserver instances may be
            // subscribed here.
            foreach (RowObserver observer in observers)
            {
                if(observer.Row.CurrentDocument!=null)
                    BackUpTwins.Add((CXPlmDocument)observer.Row.CurrentDocument);
            }
            return BackUpTwins;

        }
        public void ListenerUpdate(RowData observable, int index)
        {
            foreach (RowObserver observer in observers)
            {
                // The sending row is skipped by reference, so a row never receives its own update.
                // The index is passed on unchanged.
                if (observer.Row != observable)
                    observer.OnNext(observable, index);
            }
        }

        public void EndSubscription()
        {
            // The loop runs over a copy because OnCompleted on a RowObserver calls Unsubscribe,
            // which removes that observer from this list during the loop.
            foreach (IObserver<RowData> observer in observers.ToArray())
            {
                if(observers.Contains(observer))
                    observer.OnCompleted();
            }
            observers.Clear();
        }
    }
}
