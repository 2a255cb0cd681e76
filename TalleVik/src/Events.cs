using System;

namespace TalleVik
{
    // Arguments of the alarm, door, card and write-card events raised by readcallback and the
    // real-time log reader, in the shape of the three in CZKEUEMNetClass.ConstructorAndDelegates.cs.
    public class _IZKEMEvents_OnAlarmEvent
    {
        public Int32 alarmType;
        public UInt32 enrollNumber;
        public Int32 verified;
        public _IZKEMEvents_OnAlarmEvent(Int32 alarmType, UInt32 enrollNumber, Int32 verified) { this.alarmType = alarmType; this.enrollNumber = enrollNumber; this.verified = verified; }
    }

    public class _IZKEMEvents_OnDoorEvent
    {
        public Int32 eventType;
        public _IZKEMEvents_OnDoorEvent(Int32 eventType) { this.eventType = eventType; }
    }

    public class _IZKEMEvents_OnHIDNumEvent
    {
        public UInt32 cardNumber;
        public _IZKEMEvents_OnHIDNumEvent(UInt32 cardNumber) { this.cardNumber = cardNumber; }
    }

    public class _IZKEMEvents_OnWriteCardEvent
    {
        public UInt32 enrollNumber;
        public Int32 actionResult;
        public Int32 length;
        public _IZKEMEvents_OnWriteCardEvent(UInt32 enrollNumber, Int32 actionResult, Int32 length) { this.enrollNumber = enrollNumber; this.actionResult = actionResult; this.length = length; }
    }
}
