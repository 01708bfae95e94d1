/*
 * Edits two archive throttling limits held in an ArchiveSettings instance. Each limit is kept
 * twice: a raw value (BandWidthValue, DataCollectorValue) copied from and written back to the
 * settings, and a step index (BandWidthUsage, ConcurrentDataCollectCount) produced by GetValue and
 * GetValueForDC. LoadCommand fills all four from the settings, and JobSaveCommand copies only the
 * raw values back and awaits SaveAsync. Load and Save both dereference _settings, so the instance
 * must come from the constructor that supplies it. Failures in Load, Save or the mappers are
 * logged, not rethrown.
 */
using Core.Archive.Models;
using Core.ViewModel;
using System;
using System.Threading.Tasks;
using System.Windows.Input;

namespace Manager.ViewModel
{
    public class ThresholdSettingsViewModel : ViewModelBase
    {
        #region Private Member Variables
        /// <summary>
        /// Save writes into this same object, so whoever passed it in sees the new limits even if
        /// SaveAsync fails afterwards.
        /// </summary>
        ArchiveSettings _settings;
        /// <summary>
        /// These four defaults are shown until Load replaces them.
        /// </summary>
        double _bandWidthUsage = 50;
        double _dataCollectorCount = 2;
        double _bandWidthValue = 50;
        double _dataCollectorValue = 2;
        #endregion

        #region Public Properties
        /// <summary>
        /// Holds a step from 1 to 4 produced by GetValue, not a percentage; Save never reads it.
        /// </summary>
        public double BandWidthUsage
        {
            get { return _bandWidthUsage; }
            set { _bandWidthUsage = value; NotifyPropertyChanged("BandWidthUsage"); }
        }
        /// <summary>
        /// Holds a step from 1 to 5 produced by GetValueForDC, not a count; Save never reads it.
        /// </summary>
        public double ConcurrentDataCollectCount
        {
            get { return _dataCollectorCount; }
            set { _dataCollectorCount = value; NotifyPropertyChanged("ConcurrentDataCollectCount"); }
        }
        /// <summary>
        /// The raw percentage that Save writes back to MaxBandwidthUsageInPercentage.
        /// </summary>
        public double BandWidthValue
        {
            get { return _bandWidthValue; }
            set { _bandWidthValue = value; NotifyPropertyChanged("BandWidthValue"); }
        }
        public double DataCollectorValue
        {
            get { return _dataCollectorValue; }
            set { _dataCollectorValue = value; NotifyPropertyChanged("DataCollectorValue"); }
        }
        #endregion

        #region Relay Commands

        /// <summary>
        /// Command for job save
        /// </summary>
        public ICommand JobSaveCommand
        {
            get
            {
                // The getter builds a new RelayCommand on every read. Save catches its own
                // exceptions, so the awaited task does not fault.
                return new RelayCommand(async R =>
                {
                    await Save();
                });
            }
        }
        public ICommand LoadCommand
        {
            get
            {
                return new RelayCommand(R =>
                {
                    Load();
                });
            }
        }
        #endregion Relay Commands


        public ThresholdSettingsViewModel()
        {
        }
        public ThresholdSettingsViewModel(ArchiveSettings settings)
        {
            _settings = settings;
        }
        #region Private Methods

        private void Load()
        {
            try
            {
                // The stored number is matched as text. For example, 75 becomes "75" and maps to
                // step 3. A value such as 60 matches no case and falls back to step 2.
                BandWidthUsage = GetValue(_settings.Threshold.MaxBandwidthUsageInPercentage.ToString());
                // For example, a stored count of 8 becomes "8" and maps to step 3. A count that is
                // not a power of two between 2 and 32 gets the default 3.
                ConcurrentDataCollectCount = GetValueForDC(_settings.Threshold.MaxConcurrentFileUploadCount.ToString());
                // The raw values are kept alongside the steps so that Save can write them back
                // unchanged if the view leaves them alone.
                BandWidthValue = Convert.ToDouble(_settings.Threshold.MaxBandwidthUsageInPercentage.ToString());
                DataCollectorValue = Convert.ToDouble(_settings.Threshold.MaxConcurrentFileUploadCount.ToString());
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetAttachments", new string[] { ex.Message });
            }
        }
        /// <summary>
        /// Only BandWidthValue and DataCollectorValue are persisted. Any exception, including one
        /// from SaveAsync, is logged and swallowed, so the caller gets no signal that saving
        /// failed.
        /// </summary>
        private async Task Save()
        {
            try
            {
                _settings.Threshold.MaxBandwidthUsageInPercentage = BandWidthValue;
                _settings.Threshold.MaxConcurrentFileUploadCount = DataCollectorValue;
                await _settings.SaveAsync();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetAttachments", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Maps the percentage strings "25", "50", "75" and "100" to steps 1 to 4. Any other
        /// string, including null, for which string.Equals returns false, yields 2, the same step
        /// as "50".
        /// </summary>
        private double GetValue(string Val)
        {
            double val = 2;
            try
            {
                if (string.Equals(Val, "25", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 1;
                }
                else if (string.Equals(Val, "50", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 2;
                }
                else if (string.Equals(Val, "75", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 3;
                }
                else if (string.Equals(Val, "100", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 4;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetAttachments", new string[] { ex.Message });
            }
            return val;
        }
        /// <summary>
        /// Maps the counts "2", "4", "8", "16" and "32" to steps 1 to 5, which is the base-2
        /// logarithm of the count. Any other input yields 3, the same step as "8".
        /// </summary>
        private double GetValueForDC(string Val)
        {
            double val = 3;
            try
            {
                if (string.Equals(Val, "2", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 1;
                }
                else if (string.Equals(Val, "4", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 2; ;
                }
                else if (string.Equals(Val, "8", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 3;
                }
                else if (string.Equals(Val, "16", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 4;
                }
                else if (string.Equals(Val, "32", StringComparison.InvariantCultureIgnoreCase))
                {
                    return val = 5;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemInfoCache", "GetAttachments", new string[] { ex.Message });
            }
            return val;
        }
        #endregion Private Methods
    }
}
