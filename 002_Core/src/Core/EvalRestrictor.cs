/*
 * Answers two gate questions for the executive process: whether licensed data units remain, read
 * through ProductStatisticsManager, and whether this call is the one that creates a system-wide
 * named semaphore. Each property does its work on every read and turns any exception into a logged
 * error and a false result. When unlimited units were purchased, the semaphore check is skipped
 * entirely.
 */
using System;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using Diagnostics2;

namespace Core
{
    public class EvalRestrictor
    {
        /// <summary>
        /// Every process that uses this same string shares one kernel semaphore object.
        /// </summary>
        internal const string SemaphoreName = "DocKITArchiverExecutive";

        /// <summary>
        /// True only when the statistics load and the manager reports it can proceed; a failed load
        /// or an exception yields false. The manager is disposed before returning.
        /// </summary>
        public static bool IsDataUnitsAvailable
        {
            get
            {
                try
                {
                    using (var manager = new ProductStatisticsManager())
                    {
                        var isSuccess = manager.LoadStatistics();
                        if (isSuccess)
                        {
                            return manager.CanProceed;
                        }
                    }
                }
                catch (Exception _)
                {
                    ErrorLogger.GetInstance()
                        .WriteError(Guid.Empty, "EvalRestrictor", "IsDataUnitsAvailableAsync", _.Message);
                }

                return false;
            }
        }

        public static bool CanAllowExecutive
        {
            get
            {
                if (Product.UnlimitedUnitsPurchased)
                {
                    ErrorLogger.Execute(() =>
                        ErrorLogger
                            .GetInstance()
                            .WriteLine(
                                Guid.Empty,
                                "EvalRestrictor",
                                "CanAllExecutive",
                                Product.UnlimitedUnitsPurchased.ToString()
                            )
                    );
                    return true;
                }

                try
                {
                    // The access rule grants full control to the Everyone SID, so a process
                    // running under any account can open the same named semaphore instead of being
                    // denied access.
                    var securitySettings = new SemaphoreSecurity();
                    securitySettings.SetAccessRule(new
                        SemaphoreAccessRule(
                            new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                            SemaphoreRights.FullControl,
                            AccessControlType.Allow
                        )
                    );

                    // Receives createdNew: true when this call made the semaphore, false when one
                    // with this name already existed. The handle is released when the using block
                    // ends.
                    var @lock = false;
                    using (
                        new Semaphore(
                            1,
                            1,
                            SemaphoreName,
                            out @lock,
                            securitySettings
                        )
                    )
                    {
                        ErrorLogger
                            .GetInstance()
                            .WriteLine(
                                Guid.Empty,
                                "EvalRestrictor",
                                "CanAllowExecutive",
                                @lock ?
                                    "The eval restrictor gateway is created afresh" :
                                    "The eval restrictor gateway already exists"
                            );
                        return @lock;
                    }
                }
                catch (Exception _)
                {
                    ErrorLogger
                        .GetInstance()
                        .WriteError(Guid.Empty, "EvalRestrictor", "CanAllExecutive", _.Message);
                }

                return false;
            }
        }
    }
}
