/*
 * Plain record pairing a user SIP address with the start and end times of one app session.
 */
using System;

namespace TalsaRen.Model
{
    public class AppTimelineRecord
    {
        public int Id { get; set; }

        public string UserSipAddress { get; set; }

        public DateTime AppStartTime { get; set; }

        public DateTime AppEndTime { get; set; }
    }
}
