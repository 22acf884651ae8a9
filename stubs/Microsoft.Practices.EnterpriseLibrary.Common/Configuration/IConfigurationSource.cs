// Stand-in for Enterprise Library's configuration source (Common assembly), written from the
// suite's callers: 004's EnterpriseLibrary.Initialize hands the source to LogWriterFactory and
// ExceptionPolicyFactory, which read their sections from it.
namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration
{
    /// <summary>Where the blocks read their configuration sections from.</summary>
    public interface IConfigurationSource
    {
        /// <summary>The section of that name, or null when there is none.</summary>
        object GetSection(string sectionName);
    }
}
