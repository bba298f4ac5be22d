// Stand-in for the EWS managed API availability service (Microsoft.Exchange.WebServices.Data): GetUserAvailability
// answers from the appointments in each attendee's Calendar folder of the in-memory store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum AvailabilityData { FreeBusy, Suggestions, FreeBusyAndSuggestions }

    public sealed class AttendeeInfo
    {
        public AttendeeInfo(string smtpAddress) { SmtpAddress = smtpAddress; }
        public string SmtpAddress { get; }
    }

    public sealed class TimeWindow
    {
        public TimeWindow(DateTime startTime, DateTime endTime) { StartTime = startTime; EndTime = endTime; }
        public DateTime StartTime { get; }
        public DateTime EndTime { get; }
    }

    public sealed class CalendarEventDetails
    {
        internal CalendarEventDetails(string subject) { Subject = subject; }
        public string Subject { get; }
    }

    public sealed class CalendarEvent
    {
        internal CalendarEvent(Appointment a) { StartTime = a.Start; EndTime = a.End; FreeBusyStatus = a.LegacyFreeBusyStatus; Details = new CalendarEventDetails(a.Subject); }
        public DateTime StartTime { get; }
        public DateTime EndTime { get; }
        public LegacyFreeBusyStatus FreeBusyStatus { get; }
        public CalendarEventDetails Details { get; }
    }

    public sealed class AttendeeAvailability
    {
        internal AttendeeAvailability(IEnumerable<CalendarEvent> events) { CalendarEvents = new Collection<CalendarEvent>(events.ToList()); }
        public Collection<CalendarEvent> CalendarEvents { get; }
    }

    public sealed class ServiceResponseCollection<TResponse> : IEnumerable<TResponse>
    {
        private readonly List<TResponse> responses;
        internal ServiceResponseCollection(IEnumerable<TResponse> responses) { this.responses = responses.ToList(); }
        public int Count => responses.Count;
        public TResponse this[int index] => responses[index];
        public IEnumerator<TResponse> GetEnumerator() => responses.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class GetUserAvailabilityResults
    {
        internal GetUserAvailabilityResults(IEnumerable<AttendeeAvailability> a) { AttendeesAvailability = new ServiceResponseCollection<AttendeeAvailability>(a); }
        public ServiceResponseCollection<AttendeeAvailability> AttendeesAvailability { get; }
    }

    public sealed partial class ExchangeService
    {
        /// <summary>
        /// The requestedData argument is ignored here, so only free/busy events come back and no
        /// suggestions; in the EWS managed API it chooses between free/busy, meeting suggestions or
        /// both.
        /// </summary>
        public GetUserAvailabilityResults GetUserAvailability(IEnumerable<AttendeeInfo> attendees, TimeWindow timeWindow, AvailabilityData requestedData)
        {
            Request("GetUserAvailability");
            return new GetUserAvailabilityResults(attendees.Select(a =>
                new AttendeeAvailability(Store.Calendar(a.SmtpAddress, timeWindow.StartTime, timeWindow.EndTime).Select(ap => new CalendarEvent(ap)))));
        }
    }
}
