namespace SiMon_Common.Interfaces.Templates
{
    /// <summary>
    /// Interface for a factory to return the appropriate <see cref="ITemplateProvider"/>.
    /// </summary>
    public interface ITemplateProviderFactory
    {
        /// <summary>
        /// Gets an instance of a template provider applicable to a given key.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        ITemplateProvider Get(string key);
    }
}
