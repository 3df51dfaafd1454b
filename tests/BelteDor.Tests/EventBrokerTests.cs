/*
 * Tests EventBroker through reflection, because its constructor and Register are not public. Each
 * view is registered with a layout row that gives its ID and the event names it publishes or
 * subscribes to. When a publisher raises the named C# event, each matching subscriber's method
 * named by SubscriberUpdateUI is called. EventPublisherId limits a subscriber to a single
 * publisher.
 */
using System;
using System.Reflection;
using com.fenratra.BelteDor;
using XPlmComDataTypes;
using Xunit;

namespace BelteDor.Tests
{
    // The multi view's event broker: a view publishes an event by name, other views subscribe to it by name.
    public class EventBrokerTests
    {
        /// <summary>
        /// Selected is the event that rows name for publishing, and UpdateUI counts how often a
        /// subscriber is called.
        /// </summary>
        public class View
        {
            public event EventHandler Selected;
            public int Updates;
            public void Raise() => Selected?.Invoke(this, EventArgs.Empty);
            public void UpdateUI(object sender, EventArgs e) => Updates++;
        }

        /// <summary>
        /// Creates the broker through its non-public constructor with a single null argument.
        /// </summary>
        private static object NewBroker() =>
            Activator.CreateInstance(typeof(EventBroker), BindingFlags.Instance | BindingFlags.NonPublic, null, new object[] { null }, null);

        private static void Register(object broker, object view, IFieldCollection layoutRow) =>
            typeof(EventBroker).GetMethod("Register", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(broker, new[] { view, layoutRow });

        /// <summary>
        /// The names PublishEvent1 and SubscribeEvent1 mark the first event entry of a row, and the
        /// subscriber's attributes go on that field.
        /// </summary>
        private static IFieldCollection Row(string id, string publish = null, string subscribe = null, string publisherId = null)
        {
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("ID", id);
            if (publish != null)
                row.AddField("PublishEvent1", publish);
            if (subscribe != null)
            {
                IField field = row.AddField("SubscribeEvent1", subscribe);
                field.Attributes.AddField("SubscriberUpdateUI", "UpdateUI");
                if (publisherId != null)
                    field.Attributes.AddField("EventPublisherId", publisherId);
            }
            return row;
        }

        [Fact]
        public void SubscribersGetTheEventOfTheirPublisherOnly()
        {
            object broker = NewBroker();
            View main = new View(), other = new View(), all = new View(), onlyMain = new View(), onlyOther = new View();
            Register(broker, main, Row("Main", publish: "Selected"));
            Register(broker, other, Row("Other", publish: "Selected"));
            Register(broker, all, Row("All", subscribe: "Selected"));
            Register(broker, onlyMain, Row("OnlyMain", subscribe: "Selected", publisherId: "Main"));
            Register(broker, onlyOther, Row("OnlyOther", subscribe: "Selected", publisherId: "Other"));

            // Only main raises, so onlyOther, which is tied to publisher Other, stays at zero.
            main.Raise();

            Assert.Equal(1, all.Updates);
            Assert.Equal(1, onlyMain.Updates);
            Assert.Equal(0, onlyOther.Updates);
        }

        [Fact]
        public void RowsWithoutIdOrWithUnknownEventsPublishNothing()
        {
            object broker = NewBroker();
            View noId = new View(), subscriber = new View();
            // A publisher row with an empty ID is not wired, and a row naming an event the view
            // lacks registers without throwing. The subscriber therefore still sees no update.
            Register(broker, noId, Row("", publish: "Selected"));
            Register(broker, new View(), Row("X", publish: "NoSuchEvent"));
            Register(broker, subscriber, Row("S", subscribe: "Selected"));

            noId.Raise();

            Assert.Equal(0, subscriber.Updates);
        }
    }
}
