using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Threading;

namespace Ixmetia.Common.Remoting
{
    /// <summary>
    /// Base of the kit's objects that are handed to remote plugins: a remoted instance lives as
    /// long as its application domain.
    /// </summary>
    public class RemotingObject : MarshalByRefObject
    {
        public override object InitializeLifetimeService()
        {
            return null;
        }

        /// <summary>Publishes this object for .NET remoting under its type name.</summary>
        protected void RegisterRemotingServer()
        {
            System.Runtime.Remoting.RemotingServices.Marshal(this, GetType().FullName);
        }
    }
}

namespace Ixmetia.Common.Localization
{
    /// <summary>
    /// Localized texts and images of a DTM. Texts come from the language files (name.lang.resx) in
    /// the DTM's localization folder, images and icons from the DTM's embedded resources.
    /// </summary>
    public static class Manager
    {
        private static readonly Dictionary<string, Dictionary<string, string>> mTexts = new Dictionary<string, Dictionary<string, string>>();
        private static string mCurrent = "en";

        /// <summary>Two-letter codes of the languages found by Init, with the language's name.</summary>
        public static StringDictionary AvailableLanguages
        {
            get
            {
                StringDictionary result = new StringDictionary();
                lock (mTexts)
                {
                    foreach (string language in mTexts.Keys)
                        result[language] = new CultureInfo(language).NativeName;
                }
                return result;
            }
        }

        /// <summary>Two-letter code of the language texts are returned in.</summary>
        public static string Current
        {
            get { return mCurrent; }
            set { mCurrent = value; SetLocale(); }
        }

        /// <summary>
        /// Reads the language files of the folder; a missing folder leaves only the keys.
        /// </summary>
        public static void Init(string localizationPath)
        {
            lock (mTexts)
            {
                mTexts.Clear();
                if (string.IsNullOrEmpty(localizationPath) || !Directory.Exists(localizationPath))
                    return;
                foreach (string file in Directory.GetFiles(localizationPath, "*.resx"))
                {
                    string name = Path.GetFileNameWithoutExtension(file);
                    int dot = name.LastIndexOf('.');
                    string language = dot >= 0 ? name.Substring(dot + 1).ToLowerInvariant() : "en";
                    Dictionary<string, string> texts;
                    if (!mTexts.TryGetValue(language, out texts))
                        mTexts[language] = texts = new Dictionary<string, string>();
                    using (ResXResourceReader reader = new ResXResourceReader(file))
                    {
                        foreach (DictionaryEntry entry in reader)
                            texts[(string)entry.Key] = Convert.ToString(entry.Value);
                    }
                }
            }
        }

        /// <summary>Sets the calling thread's UI culture to the current language.</summary>
        public static void SetLocale()
        {
            try
            {
                Thread.CurrentThread.CurrentUICulture = new CultureInfo(mCurrent);
            }
            catch (ArgumentException)
            {
            }
        }

        /// <summary>
        /// The text of the key in the current language, else in English, else the key itself.
        /// </summary>
        public static string GetResString(string key)
        {
            lock (mTexts)
            {
                Dictionary<string, string> texts;
                string text;
                if (mTexts.TryGetValue(mCurrent, out texts) && texts.TryGetValue(key, out text))
                    return text;
                if (mTexts.TryGetValue("en", out texts) && texts.TryGetValue(key, out text))
                    return text;
            }
            return key;
        }

        /// <summary>The text of the key with its {n} placeholders filled from args.</summary>
        public static string GetResString(string key, object[] args)
        {
            string text = GetResString(key);
            try
            {
                return string.Format(text, args);
            }
            catch (FormatException)
            {
                return text;
            }
        }

        /// <summary>
        /// An image from the embedded resource of that name in any loaded assembly; null if none
        /// (or an exception when throwIfMissing is set).
        /// </summary>
        public static Image GetResImage(string resourceName, bool throwIfMissing)
        {
            Stream stream = FindResource(resourceName, throwIfMissing);
            if (stream == null)
                return null;
            if (resourceName.EndsWith(".ico", StringComparison.OrdinalIgnoreCase))
                return new Icon(stream).ToBitmap();
            return Image.FromStream(stream);
        }

        /// <summary>An icon from the embedded resource of that name; null if none.</summary>
        public static Icon GetResIcon(string resourceName, bool throwIfMissing)
        {
            Stream stream = FindResource(resourceName, throwIfMissing);
            return stream == null ? null : new Icon(stream);
        }

        /// <summary>An icon read from a file; null when there is no such file.</summary>
        public static Icon GetIconFromFilepath(string filepath)
        {
            if (string.IsNullOrEmpty(filepath) || !File.Exists(filepath))
                return null;
            return new Icon(filepath);
        }

        private static Stream FindResource(string resourceName, bool throwIfMissing)
        {
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (assembly.IsDynamic)
                    continue;
                Stream stream = assembly.GetManifestResourceStream(resourceName);
                if (stream != null)
                    return stream;
            }
            if (throwIfMissing)
                throw new MissingManifestResourceException(resourceName);
            return null;
        }
    }

    /// <summary>
    /// Designer component of the kit's controls that ties them to the localization manager: it
    /// sets the form thread's UI culture to the current language when it is created.
    /// </summary>
    public class ResourceManagerSetter : Component
    {
        public ResourceManagerSetter()
        {
            Manager.SetLocale();
        }
    }

    /// <summary>
    /// Resource managers for the designer code of the kit's controls.
    /// </summary>
    public static class ResourceManagerProvider
    {
        public static ComponentResourceManager GetResourceManager(Type type)
        {
            return new LocalizedResourceManager(type);
        }

        /// <summary>
        /// A control without its own resources keeps the properties the designer code sets.
        /// </summary>
        private class LocalizedResourceManager : ComponentResourceManager
        {
            public LocalizedResourceManager(Type type) : base(type)
            {
            }

            public override void ApplyResources(object value, string objectName, CultureInfo culture)
            {
                try
                {
                    base.ApplyResources(value, objectName, culture);
                }
                catch (MissingManifestResourceException)
                {
                }
            }
        }
    }
}

namespace Ixmetia.Common.Localization
{
    /// <summary>A text in the current language.</summary>
    public class LocalizedText
    {
        public LocalizedText(string value)
        {
            Value = value;
        }

        public string Value { get; set; }
    }

    /// <summary>
    /// Texts of a parameter, group or enum entry: the text shown, a help text and a hint that is
    /// shown before a changed value is taken.
    /// </summary>
    public class Label
    {
        public Label(string text) : this(text, "", "")
        {
        }

        public Label(string text, string help, string hint)
        {
            Text = new LocalizedText(text);
            Help = new LocalizedText(help);
            Hint = new LocalizedText(hint);
        }

        public LocalizedText Text { get; private set; }
        public LocalizedText Help { get; private set; }
        public LocalizedText Hint { get; private set; }
    }
}
