/*
 * Entity describing one call, covering its parties, timing, outcome, transfer and recording
 * details, plus flags recording whether it has gone to the network CSV, the local CSV and the
 * database. Because it inherits Trackable, trigger handlers fill its creation and modification
 * timestamps when it is saved.
 */
using System;

namespace TalsaRen.Model
{
    public class CallDetailRecord : Trackable
    {
        public int CallDetailRecordId { get; set; }
        public string CallIdentification { get; set; } = string.Empty;
        public string? TenantDomain { get; set; } = string.Empty;
        public string AttendantUser { get; set; } = string.Empty;
        public string CallerName { get; set; } = string.Empty;
        public string CallerUri { get; set; } = string.Empty;
        public string CalleeName { get; set; } = string.Empty;
        public string CalleeUri { get; set; } = string.Empty;
        public DateTime StartDateTime { get; set; }
        public DateTime EndDateTime { get; set; }
        public TimeSpan CallLength { get; set; }
        public TimeSpan RingTime { get; set; }
        public TimeSpan HoldTime { get; set; }
        public string ActionTaken { get; set; } = string.Empty;
        public string ActionTargetUri { get; set; } = string.Empty;
        public string CallDirection { get; set; } = string.Empty;
        public bool Connected { get; set; }
        public string TransferredByType { get; set; } = string.Empty;
        public string TransferredBy { get; set; } = string.Empty;
        public string RecordingFileName { get; set; } = string.Empty;
        public bool WrittenToNetworkCsv { get; set; }
        public bool WrittenToLocalCsv { get; set; }
        public bool WrittenToDatabase { get; set; }

        /// <summary>
        /// Builds a one-line diagnostic summary of all fields. Any exception while building it
        /// yields an empty string instead of propagating to the caller.
        /// </summary>
        public override string ToString()
        {
            try
            {
                // CallDirection is padded to at least three characters, so "In" becomes "In ". A
                // null CallDirection throws here and is caught below. string.Join treats a null
                // name or URI as empty, so "Bob" with a null URI gives "Bob-".
                return CallDirection.PadRight(3) + " Caller:" + string.Join("-", CallerName, CallerUri) + "; Callee:" +
                       string.Join("-", CalleeName, CalleeUri) + "; " +
                       $"CallLength:{CallLength}; RingTime:{RingTime}; HoldTime:{HoldTime}; Action{ActionTaken}; ActionTarget:{ActionTargetUri};" +
                       $"Connected:{Connected}; RecordingFileName:{RecordingFileName}; TransferredBy:{TransferredBy}; TransferredByType:{TransferredByType};" +
                       $"ActionTargetUri:{ActionTargetUri}; StartDateTime:{StartDateTime}; EndDateTime:{EndDateTime}; AttendantUser:{AttendantUser};" +
                       $"TenantDomain:{TenantDomain}; CallId:{CallIdentification}; WrittenToNetworkCsv:{WrittenToNetworkCsv}; WrittenToLocalCsv:{WrittenToLocalCsv};" +
                       $"WrittenToDatabase:{WrittenToDatabase};";
            }
            catch (Exception)
            {
                // Swallowing the exception keeps logging or debugging output from failing because
                // of one malformed record.
                return string.Empty;
            }
        }
    }
}
