/*
 * Routes events between configured objects by name. Register reads one field collection per
 * object. It hooks each public event listed under PUBLISHEVENT fields so that raising it calls
 * OnHandleEvent with the event name and the collection's ID, and it records the object as a
 * subscriber for each event listed under SUBSCRIBEEVENT fields. The name-to-subscriber map is
 * shared by every Register call on the same broker, so an event raised by one registered object
 * reaches subscribers registered from any collection. On dispatch, each matching subscriber first
 * runs its script callbacks through the core, and only if none returns false are its UI methods
 * invoked by reflection.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using com.fenratra.BelteDor.TreeListView;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    public class EventBroker
    {
        private readonly Core? core;
        /// <summary>
        /// Keyed by the exact event name string from a SUBSCRIBEEVENT value. Each registration
        /// appends one entry, so the same object registered twice for one event is notified twice.
        /// </summary>
        private readonly Dictionary<string, List<SubscriberParameters>> eventSubscriberMap = new Dictionary<string, List<SubscriberParameters>>();

        internal EventBroker(Core? core)
        {
            this.core = core;
        }

        internal void Register(object? obj, IFieldCollection config)
        {
            // Publisher hooks go first. A missing ID only skips them; the subscriber side is still
            // recorded from the same config.
            SubscribePublisherEvents(obj, config);
            SubscribeBrokerEvents(obj, config);
        }

        private void SubscribePublisherEvents(object? publisher, IFieldCollection? config)
        {
            var id = config?.getItemByName2("ID");
            if (string.IsNullOrWhiteSpace(id))
            {
                core?.Log?.WriteError("The field ID is not set or empty in the config.");
                return;
            }


            foreach (IField? field in config!)
            {
                if (field == null) continue;
                // Field names are matched by upper-cased prefix, so PublishEvent, PUBLISHEVENT1
                // and publishEvent_2 all count.
                if (!field.Name!.ToUpper().StartsWith("PUBLISHEVENT")) continue;
                var eventName = field.StringValue;
                if (string.IsNullOrWhiteSpace(eventName))
                {
                    core?.Log?.WriteInfo("The value of the field " + field.Name + " is empty. No event to subscribe.");
                    continue;
                }



                // Only public instance events are found, and the lookup is by exact name.
                var eventInfo = publisher!.GetType().GetEvent(eventName, BindingFlags.Public | BindingFlags.Instance);
                if (eventInfo == null)
                {
                    core?.Log?.WriteWarning("The event " + eventName + " is not a public event of the publisher object of type " + publisher.GetType().Name + ".");
                    continue;
                }

                // The lambda captures this collection's ID, which OnHandleEvent later compares
                // with each subscriber's EVENTPUBLISHERID filter.
                EventHandler? handler = (sender, e) => OnHandleEvent(sender, e, eventName, id!);


                eventInfo.AddEventHandler(publisher, handler);
            }
        }


        private void SubscribeBrokerEvents(object? subscriber, IFieldCollection? config)
        {
            foreach (IField? field in config!)
            {
                if (field == null) continue;
                if (!field.Name!.ToUpper().StartsWith("SUBSCRIBEEVENT")) continue;

                var eventToSubscribe = field.StringValue;
                if (string.IsNullOrWhiteSpace(eventToSubscribe))
                {
                    core?.Log?.WriteInfo("The value of the field " + field.Name + " is empty. No event to subscribe.");
                    continue;
                }

                if (field.Attributes == null)
                {
                    core?.Log?.WriteInfo("The attributes of the field " + field.Name + " are empty. No subscribe method set.");
                    continue;
                }

                // One entry is made per SUBSCRIBEEVENT field. The three passes below fill its sets
                // from the field's attributes, and the entry is stored even if all of them stay
                // empty.
                var parameters = new SubscriberParameters(subscriber!);



                foreach (IField? subField in field.Attributes)
                {
                    if (subField == null) continue;
                    if (!subField.Name!.ToUpper().StartsWith("SUBSCRIBERUPDATEUI")) continue;

                    var methodName = subField.StringValue;

                    // Each named method is looked up as a public instance method of the subscriber
                    // and later invoked with (sender, e), so it has to take two matching
                    // parameters.
                    var methodInfo = subscriber!.GetType().GetMethod(methodName!, BindingFlags.Public | BindingFlags.Instance);
                    if (methodInfo == null)
                    {
                        core?.Log?.WriteWarning("Method " + methodName + " is not a member of the subscriber type " + subscriber.GetType().Name + ".");
                        continue;
                    }


                    parameters.SubscriberMethods.Add(methodInfo);

                }

                foreach (IField? subField in field.Attributes)
                {
                    if (subField == null) continue;
                    if (!subField.Name!.ToUpper().StartsWith("SUBSCRIBERUPDATEMODEL")) continue;

                    var callback = subField.StringValue;
                    if (string.IsNullOrWhiteSpace(callback))
                    {
                        continue;
                    }

                    // Kept as a raw string; OnHandleEvent splits it at '@' when the event fires.
                    parameters.CallBacks.Add(callback);

                }


                foreach (IField? subField in field.Attributes)
                {
                    if (subField == null) continue;
                    if (!subField.Name!.ToUpper().StartsWith("EVENTPUBLISHERID")) continue;

                    var invokerId = subField.StringValue;
                    if (string.IsNullOrWhiteSpace(invokerId))
                    {
                        continue;
                    }

                    // A non-empty set restricts this subscriber to events raised under those
                    // publisher IDs; an empty set accepts all of them.
                    parameters.EventInvokerIds.Add(invokerId);
                }



                if (eventSubscriberMap.ContainsKey(eventToSubscribe))
                {
                    eventSubscriberMap[eventToSubscribe].Add(parameters);
                }
                else
                {
                    eventSubscriberMap[eventToSubscribe] = new List<SubscriberParameters>() { parameters };
                }


            }
        }

        private void OnHandleEvent(object? sender, EventArgs e, string eventName, string invokerId)
        {
            core?.Log?.WriteDebug("Event " + eventName + " invoked from id " + invokerId + ".");

            if (!eventSubscriberMap.TryGetValue(eventName, out var subscribers))
            {
                core?.Log?.WriteInfo("No subscriber specified for event " + eventName + ".");
                return;
            }

            // When the args carry no documents, fresh empty ones are created once per raised event
            // and shared by every subscriber's callbacks in the loop below.
            IXPlmDocument pInput = (e is FenraTraScriptEngineEventArgs inputArgs ? inputArgs.pInput : null) ?? new CXPlmDocumentClass();
            IXPlmDocument pOutput = (e is FenraTraScriptEngineEventArgs outputArgs ? outputArgs.pOutput : null) ?? new CXPlmDocumentClass();


            // EventName and InvokerId are written before any callback runs, so scripts can read
            // which event and which publisher ID triggered them.
            pInput.Attributes ??= new CFieldCollectionClass();
            pInput.Attributes.Update2(new CFieldClass()
            {
                Name = "EventName",
                Value = eventName
            });
            pInput.Attributes.Update2(new CFieldClass()
            {
                Name = "InvokerId",
                Value = invokerId
            });


            foreach (var subscriberParameters in subscribers)
            {
                // Example: the filter {"A","B"} with invokerId "C" skips this subscriber, while an
                // empty filter never skips.
                if (subscriberParameters.EventInvokerIds.Any() && !subscriberParameters.EventInvokerIds.Contains(invokerId)) continue;

                bool success = true;
                foreach (var callback in subscriberParameters.CallBacks)
                {
                    // Example: "X@Y" gives ["X","Y"], passed as the first two arguments below.
                    // "X@@Y" also gives two parts because empty entries are dropped, while "X" or
                    // "X@Y@Z" is logged and skipped.
                    var splitted = callback.Split(new char[] { '@' }, StringSplitOptions.RemoveEmptyEntries);
                    if (splitted.Length != 2)
                    {
                        core?.Log?.WriteWarning("The callback parameters for the event " + eventName + " with the publisher ID " + invokerId + " have a incorrect syntax. EventCallBack value: " + callback);
                        continue;
                    }

                    // A false result stops the remaining callbacks and this subscriber's UI
                    // methods, but the outer loop goes on to the next subscriber.
                    if (!core!.RunScriptEngineCallback(splitted[0], splitted[1], pInput, pOutput, null))
                    {
                        core?.Log?.WriteInfo("The callback for the event " + eventName + " with the publisher ID " + invokerId + " returns false. The event execution is stopped.");
                        success = false;
                        break;
                    }
                }

                if (!success)
                {
                    continue;
                }

                // Reached only when every well-formed callback returned true, including when there
                // are none.
                foreach (var methodInfo in subscriberParameters.SubscriberMethods)
                {
                    methodInfo.Invoke(subscriberParameters.SubscriberObject, new object?[] { sender, e });
                }
            }
        }


        /// <summary>
        /// Although this is a struct, its sets are reference types, so the copy stored in the map
        /// shares them with the instance filled during registration.
        /// </summary>
        private struct SubscriberParameters
        {
            internal readonly object SubscriberObject;
            internal readonly HashSet<string> EventInvokerIds;
            internal readonly HashSet<MethodInfo> SubscriberMethods;
            internal readonly HashSet<string> CallBacks;

            internal SubscriberParameters(object subscriber)
            {
                SubscriberObject = subscriber;
                EventInvokerIds = new HashSet<string>();
                SubscriberMethods = new HashSet<MethodInfo>();
                CallBacks = new HashSet<string>();
            }
        }
    }

}
