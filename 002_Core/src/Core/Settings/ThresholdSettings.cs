using System;
using System.Xml.Serialization;

namespace Core.Settings
{
    /// <summary>
    /// Class to hold the threshold settings variables which includes max number of concurrent uploads and bandwidth usage
    /// </summary>
    [Serializable]
    [XmlType("ThresholdSettings")]
    public class ThresholdSettings
    {        

        public ThresholdSettings()
        {
            MaxConcurrentFileUploadCount = 4;
            MaxBandwidthUsageInPercentage= 100;
        }

        /// <summary>
        /// Number of Maximum Concurrent file Uploads
        /// </summary>
        [XmlElement]
        public double MaxConcurrentFileUploadCount { get; set; }

        /// <summary>
        /// Maximum Bandwidth Usage in Percentage
        /// </summary>
        [XmlElement]
        public double MaxBandwidthUsageInPercentage { get; set; }

        [XmlIgnore]
        internal static int MaxDegreeOfParallelism => 32;

        [XmlIgnore]
        internal double ParallelOperationThreadCount
        {
            get
            {
                var count = (MaxBandwidthUsageInPercentage * ThresholdSettings.MaxDegreeOfParallelism) / 100;
                return (count <= 0) ? 2 : count;
            }
        }


    }
}
