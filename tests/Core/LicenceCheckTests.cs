using System;
using Core;
using Xunit;

namespace Tests.Core
{
    // The licence check Manager's Startup makes stays in force: on this machine nothing licenses the product.
    public class LicenceCheckTests
    {
        [Fact]
        public void TheStartupLicenceCheckDoesNotLetTheProgramThrough()
        {
            bool passed;
            try { passed = new ProductLicenseManager().CheckLicense(); }
            catch (Exception) { passed = false; } // Startup catches this too, and the program does not start
            Assert.False(passed);
        }
    }
}
