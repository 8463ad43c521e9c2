using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Templates
{
    /// <summary>
    /// Interface for template providers returning template data.
    /// </summary>
    public interface ITemplateProvider
    {
        /// <summary>
        /// Returns the custom template data of the template provider.
        /// </summary>
        /// <returns></returns>
        TemplateDataCollection GetTemplateData();

        /// <summary>
        /// Determines whether this <see cref="ITemplateProvider"/> provider applies to the given key.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        bool AppliesTo(string key);
    }
}
