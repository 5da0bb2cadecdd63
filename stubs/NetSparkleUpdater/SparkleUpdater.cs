// Stand-in for the NetSparkleUpdater library (and its WinForms UI), which no registry serves. It
// does the quiet update check for real: it fetches the appcast at the given address and compares
// the newest version listed there with the program's own. It downloads and installs nothing.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml.Linq;
using NetSparkleUpdater.AssemblyAccessors;
using NetSparkleUpdater.Configurations;
using NetSparkleUpdater.Enums;
using NetSparkleUpdater.SignatureVerifiers;

namespace NetSparkleUpdater.Enums
{
    public enum SecurityMode { Strict, Unsafe, UseIfPossible, OnlyVerifySoftwareDownloads }

    public enum UpdateStatus { UpdateAvailable, UpdateNotAvailable, UserSkipped, CouldNotDetermine }
}

namespace NetSparkleUpdater.SignatureVerifiers
{
    /// <summary>Checks the signatures of downloads, which this stand-in never makes.</summary>
    public class DSAChecker
    {
        public DSAChecker(SecurityMode mode, string publicKey = null, string publicKeyFile = "NetSparkle_DSA.pub")
        {
            SecurityMode = mode;
        }

        public SecurityMode SecurityMode { get; }
    }
}

namespace NetSparkleUpdater.AssemblyAccessors
{
    /// <summary>Reads the version of an assembly, the entry assembly when none is named.</summary>
    public class AssemblyReflectionAccessor
    {
        private readonly Assembly _assembly;

        public AssemblyReflectionAccessor(string assemblyName)
        {
            _assembly = string.IsNullOrEmpty(assemblyName) ? Assembly.GetEntryAssembly() : Assembly.LoadFrom(assemblyName);
        }

        public Version AssemblyVersion => _assembly?.GetName().Version ?? new Version(0, 0);
    }
}

namespace NetSparkleUpdater.Configurations
{
    /// <summary>Where the updater keeps its settings, and the program it updates.</summary>
    public class RegistryConfiguration
    {
        public RegistryConfiguration(AssemblyReflectionAccessor assemblyAccessor)
        {
            AssemblyAccessor = assemblyAccessor;
        }

        public AssemblyReflectionAccessor AssemblyAccessor { get; }

        public virtual string BuildRegistryPath() => @"Software\NetSparkle";
    }
}

namespace NetSparkleUpdater.UI.WinForms
{
    /// <summary>Shows the update windows with the program's icon.</summary>
    public class UIFactory
    {
        public UIFactory(Icon applicationIcon)
        {
            ApplicationIcon = applicationIcon;
        }

        public Icon ApplicationIcon { get; }
    }
}

namespace NetSparkleUpdater
{
    public class UpdateInfo
    {
        public UpdateInfo(UpdateStatus status, Version newestVersion)
        {
            Status = status;
            NewestVersion = newestVersion;
        }

        public UpdateStatus Status { get; }

        public Version NewestVersion { get; }
    }

    public class SparkleUpdater : IDisposable
    {
        private static readonly XNamespace Sparkle = "http://www.andymatuschak.org/xml-namespaces/sparkle";
        private readonly string _appcastUrl;
        private UpdateInfo _lastCheck;

        public SparkleUpdater(string appcastUrl, DSAChecker signatureVerifier)
        {
            _appcastUrl = appcastUrl;
            SignatureVerifier = signatureVerifier;
        }

        public event CancelEventHandler PreparingToExit;
        public event Func<object, CancelEventArgs, Task> PreparingToExitAsync;
        public event Func<Task> CloseApplicationAsync;

        public DSAChecker SignatureVerifier { get; }
        public RegistryConfiguration Configuration { get; set; }
        public UI.WinForms.UIFactory UIFactory { get; set; }
        public bool ShowsUIOnMainThread { get; set; }
        public SecurityProtocolType SecurityProtocolType { get; set; } = SecurityProtocolType.Tls12;

        /// <summary>
        /// Fetches the appcast and compares its newest item's version with the program's. Throws
        /// when the appcast cannot be fetched or read.
        /// </summary>
        public async Task<UpdateInfo> CheckForUpdatesQuietly(bool ignoreSkippedVersions = false)
        {
            ServicePointManager.SecurityProtocol |= SecurityProtocolType;
            string appcast;
            using (var client = new HttpClient())
            {
                appcast = await client.GetStringAsync(_appcastUrl).ConfigureAwait(true);
            }
            Version newest = XDocument.Parse(appcast).Descendants("item")
                .Select(item => (string)item.Element(Sparkle + "version") ?? (string)item.Element("enclosure")?.Attribute(Sparkle + "version"))
                .Select(text => Version.TryParse(text, out Version v) ? v : null)
                .Where(v => v != null)
                .DefaultIfEmpty(new Version(0, 0))
                .Max();
            Version current = (Configuration?.AssemblyAccessor ?? new AssemblyReflectionAccessor(null)).AssemblyVersion;
            _lastCheck = new UpdateInfo(newest > current ? UpdateStatus.UpdateAvailable : UpdateStatus.UpdateNotAvailable, newest);
            return _lastCheck;
        }

        /// <summary>Tells the user which version is available.</summary>
        public void ShowUpdateNeededUI(bool isUpdateAlreadyDownloaded = false)
        {
            MessageBox.Show($"Version {_lastCheck?.NewestVersion} is available.", "Software Update", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        public void Dispose()
        {
        }
    }
}
