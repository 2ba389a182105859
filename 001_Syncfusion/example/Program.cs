using System;
using Syncfusion;

namespace CalculateWebExample
{
    /// <summary>
    /// Prints what CalculateWebAssembly reports of the Syncfusion.Calculate.Web assembly.
    /// </summary>
    internal static class Program
    {
        private static void Main()
        {
            Console.WriteLine("Name:          " + CalculateWebAssembly.Name);
            Console.WriteLine("RootNamespace: " + CalculateWebAssembly.RootNamespace);
            Console.WriteLine("Assembly:      " + CalculateWebAssembly.Assembly.FullName);
        }
    }
}
