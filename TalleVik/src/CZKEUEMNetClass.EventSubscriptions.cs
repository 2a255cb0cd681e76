/*
 * Lets callers attach and detach handlers for twelve events of CZKEUEMNetClass, covering
 * connection, verification, finger feature, card, door, alarm, template, menu and event-number
 * notices. Each event's add and remove accessors read that event's private delegate field and
 * build a new invocation list with Delegate.Combine or Delegate.Remove. They publish the new list
 * with Interlocked.CompareExchange and retry until no other thread changed the field in between.
 * These delegate fields are the only state touched here. Subscriptions need no set order and may
 * come from any thread.
 */
using System;
using System.Threading;



namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Each public event wraps one private delegate field and uses the same lock-free add and
        /// remove loop; the field is named after the event, onConnected for OnConnected. Raising
        /// code has to copy the field to a local before testing it for null and invoking it.
        /// Without that copy, a concurrent remove could set the field to null between the test
        /// and the call.
        /// </summary>
        public event OnConnectedEvent OnConnected
        {
            // Subscribing works on a snapshot. With the field at [A] and B being added, the
            // snapshot is [A] and combined becomes [A, B], which is stored only if the field still
            // holds [A]. A null field makes combined equal to value alone, and a null value leaves
            // the list as it was. Adding the same handler twice puts it in the list twice, so
            // invoking the list calls it twice and it takes two removals to drop it.
            add
            {
                // The field is read once, before the loop. Later passes reuse the value
                // CompareExchange handed back, which was the field's content at the failed
                // exchange, so the loop needs no extra read.
                OnConnectedEvent onConnectedEvent = this.onConnected;
                OnConnectedEvent onConnectedEvent2;
                do
                {
                    // combined is built from this snapshot and never from a fresh read of the
                    // field. What gets stored is therefore exactly the checked list plus value,
                    // and the loop condition tests the returned value against this same snapshot.
                    onConnectedEvent2 = onConnectedEvent;
                    OnConnectedEvent combined = (OnConnectedEvent)Delegate.Combine(onConnectedEvent2, value);
                    // CompareExchange stores combined only if this.onConnected still holds the
                    // snapshot onConnectedEvent2, and returns whatever this.onConnected held at that
                    // moment. If another thread added or removed a handler in between, the return
                    // differs from the snapshot, the loop repeats with the fresher list, and
                    // neither change is lost. No lock is taken, so a handler may run on any thread
                    // without deadlocking against a subscription.
                    onConnectedEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnConnectedEvent>(ref this.onConnected, combined, onConnectedEvent2);
                }
                while (onConnectedEvent != onConnectedEvent2);
            }
            // Unsubscribing uses the same snapshot-and-exchange loop as add, but shrinks the list
            // with Delegate.Remove instead of growing it.
            remove
            {
                // As in add, one read before the loop seeds the first snapshot, and retries take
                // the fresher list returned by CompareExchange.
                OnConnectedEvent onConnectedEvent = this.onConnected;
                OnConnectedEvent onConnectedEvent2;
                do
                {
                    onConnectedEvent2 = onConnectedEvent;
                    // Delegate.Remove drops the last occurrence of value's invocation list from
                    // the snapshot, so [A, B, A] minus A gives [A, B]. If value is null or absent,
                    // the snapshot comes back unchanged and the exchange stores the same list.
                    // Removing the only handler returns null, which puts the field back to its
                    // empty state.
                    OnConnectedEvent removed = (OnConnectedEvent)Delegate.Remove(onConnectedEvent2, value);
                    // If another thread subscribed between the snapshot and this exchange, the
                    // exchange fails. The loop then redoes the removal on the list that now holds
                    // the new handler, so that handler is kept.
                    onConnectedEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnConnectedEvent>(ref this.onConnected, removed, onConnectedEvent2);
                }
                while (onConnectedEvent != onConnectedEvent2);
            }
        }

        /// <summary>
        /// OnDisConnected keeps its handlers in onDisConnected, a list separate from onConnected,
        /// so subscribing to one connection event does not subscribe to the other.
        /// </summary>
        public event OnDisConnectedEvent OnDisConnected
        {
            // Combine appends value after the existing entries, so handlers in onDisConnected sit
            // in the order they were subscribed.
            add
            {
                OnDisConnectedEvent onDisConnectedEvent = this.onDisConnected;
                OnDisConnectedEvent onDisConnectedEvent2;
                do
                {
                    onDisConnectedEvent2 = onDisConnectedEvent;
                    OnDisConnectedEvent combined = (OnDisConnectedEvent)Delegate.Combine(onDisConnectedEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onDisConnected.
                    onDisConnectedEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnDisConnectedEvent>(ref this.onDisConnected, combined, onDisConnectedEvent2);
                }
                while (onDisConnectedEvent != onDisConnectedEvent2);
            }
            // Removal here touches only onDisConnected. A handler also attached to OnConnected
            // stays attached there.
            remove
            {
                OnDisConnectedEvent onDisConnectedEvent = this.onDisConnected;
                OnDisConnectedEvent onDisConnectedEvent2;
                do
                {
                    onDisConnectedEvent2 = onDisConnectedEvent;
                    // Same last-occurrence rule as in OnConnected's remove, applied to onDisConnected.
                    OnDisConnectedEvent removed = (OnDisConnectedEvent)Delegate.Remove(onDisConnectedEvent2, value);
                    onDisConnectedEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnDisConnectedEvent>(ref this.onDisConnected, removed, onDisConnectedEvent2);
                }
                while (onDisConnectedEvent != onDisConnectedEvent2);
            }
        }

        /// <summary>
        /// OnVerify's accessors update onVerify with the same loop. A contended update costs only
        /// another Combine and another exchange, and no thread waits on a lock.
        /// </summary>
        public event OnVerifyEvent OnVerify
        {
            add
            {
                OnVerifyEvent onVerifyEvent = this.onVerify;
                OnVerifyEvent onVerifyEvent2;
                do
                {
                    onVerifyEvent2 = onVerifyEvent;
                    OnVerifyEvent combined = (OnVerifyEvent)Delegate.Combine(onVerifyEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onVerify.
                    onVerifyEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnVerifyEvent>(ref this.onVerify, combined, onVerifyEvent2);
                }
                while (onVerifyEvent != onVerifyEvent2);
            }
            // Unsubscribing a handler that was never added to OnVerify changes nothing. When no
            // other thread intervenes, Delegate.Remove returns the snapshot itself and the loop
            // ends after one pass.
            remove
            {
                OnVerifyEvent onVerifyEvent = this.onVerify;
                OnVerifyEvent onVerifyEvent2;
                do
                {
                    onVerifyEvent2 = onVerifyEvent;
                    OnVerifyEvent removed = (OnVerifyEvent)Delegate.Remove(onVerifyEvent2, value);
                    onVerifyEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnVerifyEvent>(ref this.onVerify, removed, onVerifyEvent2);
                }
                while (onVerifyEvent != onVerifyEvent2);
            }
        }

        /// <summary>
        /// Each OnFingerFeature subscription builds a new delegate object and leaves the old list
        /// intact, because delegates are immutable. Code already holding a copy of onFingerFeature
        /// keeps invoking only the handlers it copied.
        /// </summary>
        public event OnFingerFeatureEvent OnFingerFeature
        {
            add
            {
                OnFingerFeatureEvent onFingerFeatureEvent = this.onFingerFeature;
                OnFingerFeatureEvent onFingerFeatureEvent2;
                do
                {
                    onFingerFeatureEvent2 = onFingerFeatureEvent;
                    OnFingerFeatureEvent combined = (OnFingerFeatureEvent)Delegate.Combine(onFingerFeatureEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onFingerFeature.
                    onFingerFeatureEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnFingerFeatureEvent>(ref this.onFingerFeature, combined, onFingerFeatureEvent2);
                }
                while (onFingerFeatureEvent != onFingerFeatureEvent2);
            }
            // A handler removed from OnFingerFeature while a raising thread holds a copy of the
            // old list can still be called once from that copy. Handlers must tolerate a call just
            // after they unsubscribe.
            remove
            {
                OnFingerFeatureEvent onFingerFeatureEvent = this.onFingerFeature;
                OnFingerFeatureEvent onFingerFeatureEvent2;
                do
                {
                    onFingerFeatureEvent2 = onFingerFeatureEvent;
                    OnFingerFeatureEvent removed = (OnFingerFeatureEvent)Delegate.Remove(onFingerFeatureEvent2, value);
                    onFingerFeatureEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnFingerFeatureEvent>(ref this.onFingerFeature, removed, onFingerFeatureEvent2);
                }
                while (onFingerFeatureEvent != onFingerFeatureEvent2);
            }
        }

        /// <summary>
        /// OnHIDNum follows the same add and remove loop on onHIDNum. The loop body may run more
        /// than once, so it holds only the Combine or Remove and the exchange, with no other side
        /// effects.
        /// </summary>
        public event OnHIDNumEvent OnHIDNum
        {
            add
            {
                OnHIDNumEvent onHIDNumEvent = this.onHIDNum;
                OnHIDNumEvent onHIDNumEvent2;
                do
                {
                    onHIDNumEvent2 = onHIDNumEvent;
                    OnHIDNumEvent combined = (OnHIDNumEvent)Delegate.Combine(onHIDNumEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onHIDNum.
                    onHIDNumEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnHIDNumEvent>(ref this.onHIDNum, combined, onHIDNumEvent2);
                }
                while (onHIDNumEvent != onHIDNumEvent2);
            }
            // Delegate.Remove matches by target and method. A fresh delegate for the same instance
            // method removes an earlier one, but a new lambda with an identical body is a
            // different method and removes nothing.
            remove
            {
                OnHIDNumEvent onHIDNumEvent = this.onHIDNum;
                OnHIDNumEvent onHIDNumEvent2;
                do
                {
                    onHIDNumEvent2 = onHIDNumEvent;
                    OnHIDNumEvent removed = (OnHIDNumEvent)Delegate.Remove(onHIDNumEvent2, value);
                    onHIDNumEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnHIDNumEvent>(ref this.onHIDNum, removed, onHIDNumEvent2);
                }
                while (onHIDNumEvent != onHIDNumEvent2);
            }
        }

        /// <summary>
        /// The cast after Combine holds because both operands are OnDoorEvent. Combine returns the
        /// base Delegate type, and CompareExchange&lt;T&gt; needs the exact field type.
        /// </summary>
        public event OnDoorEvent OnDoor
        {
            add
            {
                OnDoorEvent onDoorEvent = this.onDoor;
                OnDoorEvent onDoorEvent2;
                do
                {
                    onDoorEvent2 = onDoorEvent;
                    OnDoorEvent combined = (OnDoorEvent)Delegate.Combine(onDoorEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onDoor.
                    onDoorEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnDoorEvent>(ref this.onDoor, combined, onDoorEvent2);
                }
                while (onDoorEvent != onDoorEvent2);
            }
            // When value is itself a multicast delegate, Remove takes it out only if its whole
            // list appears as one contiguous run. For example, [A, B, C] minus [A, C] stays [A, B,
            // C].
            remove
            {
                OnDoorEvent onDoorEvent = this.onDoor;
                OnDoorEvent onDoorEvent2;
                do
                {
                    onDoorEvent2 = onDoorEvent;
                    OnDoorEvent removed = (OnDoorEvent)Delegate.Remove(onDoorEvent2, value);
                    onDoorEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnDoorEvent>(ref this.onDoor, removed, onDoorEvent2);
                }
                while (onDoorEvent != onDoorEvent2);
            }
        }

        /// <summary>
        /// OnAlarm's add leaves onAlarm holding every handler ever added and not yet removed, in
        /// subscription order, whatever the interleaving of threads.
        /// </summary>
        public event OnAlarmEvent OnAlarm
        {
            add
            {
                OnAlarmEvent onAlarmEvent = this.onAlarm;
                OnAlarmEvent onAlarmEvent2;
                do
                {
                    onAlarmEvent2 = onAlarmEvent;
                    OnAlarmEvent combined = (OnAlarmEvent)Delegate.Combine(onAlarmEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onAlarm.
                    onAlarmEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnAlarmEvent>(ref this.onAlarm, combined, onAlarmEvent2);
                }
                while (onAlarmEvent != onAlarmEvent2);
            }
            // A remove racing an add on OnAlarm ends with both changes applied, because whichever
            // exchange fails repeats its work on the list the other stored.
            remove
            {
                OnAlarmEvent onAlarmEvent = this.onAlarm;
                OnAlarmEvent onAlarmEvent2;
                do
                {
                    onAlarmEvent2 = onAlarmEvent;
                    OnAlarmEvent removed = (OnAlarmEvent)Delegate.Remove(onAlarmEvent2, value);
                    onAlarmEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnAlarmEvent>(ref this.onAlarm, removed, onAlarmEvent2);
                }
                while (onAlarmEvent != onAlarmEvent2);
            }
        }

        /// <summary>
        /// OnWriteCard's handlers live only in onWriteCard. Clearing that field elsewhere would
        /// drop all of them at once, outside this loop.
        /// </summary>
        public event OnWriteCardEvent OnWriteCard
        {
            add
            {
                OnWriteCardEvent onWriteCardEvent = this.onWriteCard;
                OnWriteCardEvent onWriteCardEvent2;
                do
                {
                    onWriteCardEvent2 = onWriteCardEvent;
                    OnWriteCardEvent combined = (OnWriteCardEvent)Delegate.Combine(onWriteCardEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onWriteCard.
                    onWriteCardEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnWriteCardEvent>(ref this.onWriteCard, combined, onWriteCardEvent2);
                }
                while (onWriteCardEvent != onWriteCardEvent2);
            }
            // Removal from OnWriteCard retries only when onWriteCard changed between the snapshot
            // and the exchange, so an uncontended unsubscribe makes one pass.
            remove
            {
                OnWriteCardEvent onWriteCardEvent = this.onWriteCard;
                OnWriteCardEvent onWriteCardEvent2;
                do
                {
                    onWriteCardEvent2 = onWriteCardEvent;
                    OnWriteCardEvent removed = (OnWriteCardEvent)Delegate.Remove(onWriteCardEvent2, value);
                    onWriteCardEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnWriteCardEvent>(ref this.onWriteCard, removed, onWriteCardEvent2);
                }
                while (onWriteCardEvent != onWriteCardEvent2);
            }
        }

        /// <summary>
        /// OnEmptyCard uses the same loop on onEmptyCard. A subscription added during a raise
        /// reaches only later raises, since the raising copy was taken first.
        /// </summary>
        public event OnEmptyCardEvent OnEmptyCard
        {
            add
            {
                OnEmptyCardEvent onEmptyCardEvent = this.onEmptyCard;
                OnEmptyCardEvent onEmptyCardEvent2;
                do
                {
                    onEmptyCardEvent2 = onEmptyCardEvent;
                    OnEmptyCardEvent combined = (OnEmptyCardEvent)Delegate.Combine(onEmptyCardEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onEmptyCard.
                    onEmptyCardEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnEmptyCardEvent>(ref this.onEmptyCard, combined, onEmptyCardEvent2);
                }
                while (onEmptyCardEvent != onEmptyCardEvent2);
            }
            // Removing one duplicate from OnEmptyCard leaves the earlier copies, so [A, A] minus A
            // gives [A].
            remove
            {
                OnEmptyCardEvent onEmptyCardEvent = this.onEmptyCard;
                OnEmptyCardEvent onEmptyCardEvent2;
                do
                {
                    onEmptyCardEvent2 = onEmptyCardEvent;
                    OnEmptyCardEvent removed = (OnEmptyCardEvent)Delegate.Remove(onEmptyCardEvent2, value);
                    onEmptyCardEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnEmptyCardEvent>(ref this.onEmptyCard, removed, onEmptyCardEvent2);
                }
                while (onEmptyCardEvent != onEmptyCardEvent2);
            }
        }

        /// <summary>
        /// OnDeleteTemplate stores into onDeleteTemplate. Combining with a null current list
        /// returns value itself, so the first subscriber's delegate becomes the field.
        /// </summary>
        public event OnDeleteTemplateEvent OnDeleteTemplate
        {
            add
            {
                OnDeleteTemplateEvent onDeleteTemplateEvent = this.onDeleteTemplate;
                OnDeleteTemplateEvent onDeleteTemplateEvent2;
                do
                {
                    onDeleteTemplateEvent2 = onDeleteTemplateEvent;
                    OnDeleteTemplateEvent combined = (OnDeleteTemplateEvent)Delegate.Combine(onDeleteTemplateEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onDeleteTemplate.
                    onDeleteTemplateEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnDeleteTemplateEvent>(ref this.onDeleteTemplate, combined, onDeleteTemplateEvent2);
                }
                while (onDeleteTemplateEvent != onDeleteTemplateEvent2);
            }
            // Unsubscribing the last OnDeleteTemplate handler returns the field to null, the same
            // state as before any subscription.
            remove
            {
                OnDeleteTemplateEvent onDeleteTemplateEvent = this.onDeleteTemplate;
                OnDeleteTemplateEvent onDeleteTemplateEvent2;
                do
                {
                    onDeleteTemplateEvent2 = onDeleteTemplateEvent;
                    OnDeleteTemplateEvent removed = (OnDeleteTemplateEvent)Delegate.Remove(onDeleteTemplateEvent2, value);
                    onDeleteTemplateEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnDeleteTemplateEvent>(ref this.onDeleteTemplate, removed, onDeleteTemplateEvent2);
                }
                while (onDeleteTemplateEvent != onDeleteTemplateEvent2);
            }
        }

        /// <summary>
        /// OnEnterMenu keeps its handlers in onEnterMenu. Subscribing with a null value leaves the
        /// list unchanged and still makes one exchange.
        /// </summary>
        public event OnEnterMenuEvent OnEnterMenu
        {
            add
            {
                OnEnterMenuEvent onEnterMenuEvent = this.onEnterMenu;
                OnEnterMenuEvent onEnterMenuEvent2;
                do
                {
                    onEnterMenuEvent2 = onEnterMenuEvent;
                    OnEnterMenuEvent combined = (OnEnterMenuEvent)Delegate.Combine(onEnterMenuEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onEnterMenu.
                    onEnterMenuEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnEnterMenuEvent>(ref this.onEnterMenu, combined, onEnterMenuEvent2);
                }
                while (onEnterMenuEvent != onEnterMenuEvent2);
            }
            // Removal from OnEnterMenu follows the last-occurrence and contiguous-run rules of
            // Delegate.Remove on onEnterMenu.
            remove
            {
                OnEnterMenuEvent onEnterMenuEvent = this.onEnterMenu;
                OnEnterMenuEvent onEnterMenuEvent2;
                do
                {
                    onEnterMenuEvent2 = onEnterMenuEvent;
                    OnEnterMenuEvent removed = (OnEnterMenuEvent)Delegate.Remove(onEnterMenuEvent2, value);
                    onEnterMenuEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnEnterMenuEvent>(ref this.onEnterMenu, removed, onEnterMenuEvent2);
                }
                while (onEnterMenuEvent != onEnterMenuEvent2);
            }
        }

        /// <summary>
        /// OnEventNum, the last event here, applies the same combine-and-exchange loop to
        /// onEventNum.
        /// </summary>
        public event OnEventNumEvent OnEventNum
        {
            add
            {
                OnEventNumEvent onEventNumEvent = this.onEventNum;
                OnEventNumEvent onEventNumEvent2;
                do
                {
                    onEventNumEvent2 = onEventNumEvent;
                    OnEventNumEvent combined = (OnEventNumEvent)Delegate.Combine(onEventNumEvent2, value);
                    // Same CompareExchange rule as in OnConnected's add, applied to onEventNum.
                    onEventNumEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnEventNumEvent>(ref this.onEventNum, combined, onEventNumEvent2);
                }
                while (onEventNumEvent != onEventNumEvent2);
            }
            // Removing from OnEventNum with no handlers attached passes null to Delegate.Remove,
            // which returns null. Without contention the exchange then leaves the field null and
            // ends the loop.
            remove
            {
                OnEventNumEvent onEventNumEvent = this.onEventNum;
                OnEventNumEvent onEventNumEvent2;
                do
                {
                    onEventNumEvent2 = onEventNumEvent;
                    // Same last-occurrence rule as in OnConnected's remove, applied to onEventNum.
                    OnEventNumEvent removed = (OnEventNumEvent)Delegate.Remove(onEventNumEvent2, value);
                    onEventNumEvent = Interlocked.CompareExchange<CZKEUEMNetClass.OnEventNumEvent>(ref this.onEventNum, removed, onEventNumEvent2);
                }
                while (onEventNumEvent != onEventNumEvent2);
            }
        }
    }
}
