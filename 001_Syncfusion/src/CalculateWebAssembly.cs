using System;

namespace Syncfusion
{
    /// <summary>
    /// Provides infrastructure for using Syncfusion.Calculate.Web at run time.
    /// </summary>
    public class CalculateWebAssembly
    {
        #region Initialize
        /// <summary>
        /// Runs once, before any field is first read, so the readonly fields are always set.
        /// </summary>
        static CalculateWebAssembly()
        {
            RootNamespace = "Syncfusion.Calculate.Web";
            // Taken from this type, so it names the library whatever assembly calls it.
            Assembly = typeof(CalculateWebAssembly).Assembly;
            string assemblyFullName = Assembly.FullName;
            int index = assemblyFullName.IndexOf(",");
            // Keeps the text before the first comma, e.g. "Syncfusion.Calculate.Web, Version=..."
            // gives "Syncfusion.Calculate.Web".
            Name = assemblyFullName.Substring(0, index);
        }
        #endregion

        #region fields
        /// <summary>
        /// Gets Syncfusion.Calculate.Web Assembly name.
        /// </summary>
        public static readonly string Name;
        /// <summary>
        /// Gets Syncfusion.Calculate.Web System.Reflection.Assembly.
        /// </summary>
        public static readonly System.Reflection.Assembly Assembly;
        /// <summary>
        /// Gets Syncfusion.Calculate.Web Assembly RootNamespace.
        /// </summary>
        public static readonly string RootNamespace;
        #endregion
    }
    /// <summary>
    /// AssemblyInfo
    /// </summary>
    internal class AssemblyInfo : CalculateWebAssembly
    {
    }
}
