using System;
using System.Globalization;
using System.Reflection;
using System.Resources;

namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// One shared reader of product string tables: the caller names the table
    /// (ProductStringResource) and the assembly that embeds it (CallingAssembly), then reads
    /// strings by token and language. Changing either setting switches every later lookup.
    /// </summary>
    public sealed class SymelorResourceManager
    {
        private static readonly SymelorResourceManager m_Instance = new SymelorResourceManager();
        private readonly object padlock = new object();
        private string m_ProductStringResource;
        private Assembly m_CallingAssembly;
        private ResourceManager m_Manager;

        private SymelorResourceManager()
        {
        }

        public static SymelorResourceManager Instance
        {
            get { return m_Instance; }
        }

        public string ProductStringResource
        {
            get { return m_ProductStringResource; }
            set { lock (padlock) { m_ProductStringResource = value; m_Manager = null; } }
        }

        public Assembly CallingAssembly
        {
            get { return m_CallingAssembly; }
            set { lock (padlock) { m_CallingAssembly = value; m_Manager = null; } }
        }

        /// <summary>
        /// Throws InvalidOperationException before the table is named, MissingManifestResourceException
        /// when the table is not embedded or holds no such token.
        /// </summary>
        public string GetString(string token, eSymelorLanguages language)
        {
            ResourceManager manager;
            lock (padlock)
            {
                if (m_Manager == null)
                {
                    if (string.IsNullOrEmpty(m_ProductStringResource) || m_CallingAssembly == null)
                        throw new InvalidOperationException("SymelorResourceManager: ProductStringResource and CallingAssembly must be set first.");
                    m_Manager = new ResourceManager(m_ProductStringResource, m_CallingAssembly);
                }
                manager = m_Manager;
            }

            string text = manager.GetString(token, GetCulture(language));
            if (text == null)
                throw new MissingManifestResourceException("Token '" + token + "' not found in " + m_ProductStringResource + ".");
            return text;
        }

        private static CultureInfo GetCulture(eSymelorLanguages language)
        {
            switch (language)
            {
                case eSymelorLanguages.English:
                    return CultureInfo.GetCultureInfo("en");
                default:
                    return CultureInfo.InvariantCulture;
            }
        }
    }
}
