// Stand-in for IIS's administration API (Microsoft.Web.Administration), which is not served: the members
// 008_WebServiceSetup calls. Sites, applications and application pools are kept as IIS keeps them, in an
// applicationHost.config file (System32\inetsrv\config); where there is none yet, a fresh IIS's is made:
// "Default Web Site" on http port 80 and the pools DefaultAppPool and ASP.NET v4.0.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public enum ManagedPipelineMode
    {
        Integrated = 0,
        Classic = 1
    }

    public sealed class ServerManager : IDisposable
    {
        internal readonly XDocument Document;
        readonly string file;

        public ServerManager()
        {
            file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "inetsrv", "config", "applicationHost.config");
            Document = File.Exists(file) ? XDocument.Load(file) : XDocument.Parse(@"<configuration>
  <system.applicationHost>
    <applicationPools>
      <add name=""DefaultAppPool"" managedRuntimeVersion=""v4.0"" managedPipelineMode=""Integrated"" />
      <add name=""ASP.NET v4.0"" managedRuntimeVersion=""v4.0"" managedPipelineMode=""Integrated"" />
    </applicationPools>
    <sites>
      <site name=""Default Web Site"" id=""1"">
        <application path=""/"" applicationPool=""DefaultAppPool"">
          <virtualDirectory path=""/"" physicalPath=""%SystemDrive%\inetpub\wwwroot"" />
        </application>
        <bindings>
          <binding protocol=""http"" bindingInformation=""*:80:"" />
        </bindings>
      </site>
    </sites>
  </system.applicationHost>
</configuration>");
        }

        XElement Host { get { return Document.Root.Element("system.applicationHost"); } }

        public List<Site> Sites
        {
            get { return Host.Element("sites").Elements("site").Select(s => new Site(s)).ToList(); }
        }

        public ApplicationPoolCollection ApplicationPools
        {
            get { return new ApplicationPoolCollection(Host.Element("applicationPools")); }
        }

        public Configuration GetApplicationHostConfiguration() { return new Configuration(Document.Root); }

        /// <summary>Saves the changes to applicationHost.config.</summary>
        public void CommitChanges()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            Document.Save(file);
        }

        public void Dispose() { }
    }

    public sealed class ApplicationPoolCollection
    {
        readonly XElement pools;
        internal ApplicationPoolCollection(XElement pools) { this.pools = pools; }

        /// <summary>The pool of that name, or null.</summary>
        public ApplicationPool this[string name]
        {
            get
            {
                XElement pool = pools.Elements("add").FirstOrDefault(p => (string)p.Attribute("name") == name);
                return pool == null ? null : new ApplicationPool(pool);
            }
        }
    }

    public sealed class ApplicationPool
    {
        readonly XElement pool;
        internal ApplicationPool(XElement pool) { this.pool = pool; }

        public string ManagedRuntimeVersion { get { return (string)pool.Attribute("managedRuntimeVersion") ?? "v4.0"; } }

        public ManagedPipelineMode ManagedPipelineMode
        {
            get { return (ManagedPipelineMode)Enum.Parse(typeof(ManagedPipelineMode), (string)pool.Attribute("managedPipelineMode") ?? "Integrated"); }
        }
    }

    public sealed class Site
    {
        readonly XElement site;
        internal Site(XElement site) { this.site = site; }

        public string Name { get { return (string)site.Attribute("name"); } }
        public ApplicationCollection Applications { get { return new ApplicationCollection(site); } }

        public IEnumerable<Binding> Bindings
        {
            get { return site.Element("bindings").Elements("binding").Select(b => new Binding(b)).ToList(); }
        }
    }

    public sealed class Binding
    {
        readonly XElement binding;
        internal Binding(XElement binding) { this.binding = binding; }
        public string Protocol { get { return (string)binding.Attribute("protocol"); } }
        /// <summary>Address:port:host name, e.g. "*:80:".</summary>
        public string BindingInformation { get { return (string)binding.Attribute("bindingInformation"); } }
    }

    public sealed class ApplicationCollection : IEnumerable<Application>
    {
        readonly XElement site;
        internal ApplicationCollection(XElement site) { this.site = site; }

        /// <summary>The application at that path, or null.</summary>
        public Application this[string path]
        {
            get
            {
                XElement application = site.Elements("application").FirstOrDefault(a => string.Equals((string)a.Attribute("path"), path, StringComparison.OrdinalIgnoreCase));
                return application == null ? null : new Application(application);
            }
        }

        public Application Add(string path, string physicalPath)
        {
            var application = new XElement("application", new XAttribute("path", path),
                new XElement("virtualDirectory", new XAttribute("path", "/"), new XAttribute("physicalPath", physicalPath)));
            // The new element goes after the site's last application, so on a site with none, Last
            // throws InvalidOperationException, where IIS would add it as the first.
            site.Elements("application").Last().AddAfterSelf(application);
            return new Application(application);
        }

        public IEnumerator<Application> GetEnumerator() { return site.Elements("application").Select(a => new Application(a)).GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public sealed class Application
    {
        readonly XElement application;
        internal Application(XElement application) { this.application = application; }

        public string Path { get { return (string)application.Attribute("path"); } }

        public string ApplicationPoolName
        {
            get { return (string)application.Attribute("applicationPool") ?? ""; }
            set { application.SetAttributeValue("applicationPool", value); }
        }

        public VirtualDirectoryCollection VirtualDirectories { get { return new VirtualDirectoryCollection(application); } }
    }

    public sealed class VirtualDirectoryCollection
    {
        readonly XElement application;
        internal VirtualDirectoryCollection(XElement application) { this.application = application; }

        public VirtualDirectory this[string path]
        {
            get
            {
                XElement directory = application.Elements("virtualDirectory").FirstOrDefault(v => (string)v.Attribute("path") == path);
                return directory == null ? null : new VirtualDirectory(directory);
            }
        }
    }

    public sealed class VirtualDirectory
    {
        readonly XElement directory;
        internal VirtualDirectory(XElement directory) { this.directory = directory; }

        public string PhysicalPath
        {
            get { return (string)directory.Attribute("physicalPath"); }
            set { directory.SetAttributeValue("physicalPath", value); }
        }
    }

    public sealed class Configuration
    {
        readonly XElement root;
        internal Configuration(XElement root) { this.root = root; }

        /// <summary>The section (e.g. "system.webServer/httpErrors") for a location path, made where there is none.</summary>
        public ConfigurationSection GetSection(string sectionPath, string locationPath)
        {
            XElement location = root.Elements("location").FirstOrDefault(l => (string)l.Attribute("path") == locationPath);
            if (location == null)
            {
                location = new XElement("location", new XAttribute("path", locationPath));
                root.Add(location);
            }
            XElement section = location;
            // Any section name is accepted, and missing location and section elements are made
            // even by a read, so a later CommitChanges saves them; IIS rejects section names that
            // its schema does not know.
            foreach (string name in sectionPath.Split('/'))
            {
                XElement child = section.Element(name);
                if (child == null) section.Add(child = new XElement(name));
                section = child;
            }
            return new ConfigurationSection(section);
        }
    }

    public sealed class ConfigurationSection
    {
        readonly XElement section;
        internal ConfigurationSection(XElement section) { this.section = section; }
        public ConfigurationAttribute GetAttribute(string attributeName) { return new ConfigurationAttribute(section, attributeName); }
    }

    public sealed class ConfigurationAttribute
    {
        readonly XElement section;
        readonly string name;
        internal ConfigurationAttribute(XElement section, string name) { this.section = section; this.name = name; }

        public object Value
        {
            // Gives the stored string, or null where the attribute is unset; IIS gives the value
            // in its schema type, and the schema default where it is unset.
            get { return (string)section.Attribute(name); }
            set { section.SetAttributeValue(name, value); }
        }
    }
}
