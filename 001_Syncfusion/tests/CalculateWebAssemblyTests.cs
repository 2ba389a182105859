/*
 * Checks that CalculateWebAssembly reports the assembly holding its own type, and that the
 * assembly's full name, Name and RootNamespace all match the library name.
 */
using Syncfusion;
using Xunit;

namespace Syncfusion.Calculate.Web.Tests
{
    public class CalculateWebAssemblyTests
    {
        [Fact]
        public void ReportsTheLibraryAssemblyByName()
        {
            Assert.Same(typeof(CalculateWebAssembly).Assembly, CalculateWebAssembly.Assembly);
            // Only the prefix is checked, so the test passes whatever version, culture or key
            // follows.
            Assert.StartsWith("Syncfusion.Calculate.Web, Version=", CalculateWebAssembly.Assembly.FullName);
            Assert.Equal("Syncfusion.Calculate.Web", CalculateWebAssembly.Name);
            Assert.Equal("Syncfusion.Calculate.Web", CalculateWebAssembly.RootNamespace);
        }
    }
}
