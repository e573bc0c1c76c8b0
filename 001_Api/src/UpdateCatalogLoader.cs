/*
 * Downloads an update catalog XML, checks that it belongs to the controller's application, and
 * turns its entries into an UpdateCatalog. The constructor runs the download through the given
 * UpdateDownloader2 at once and records a failure, a cancellation (which means the cached catalog
 * is used) or the loaded document. If offline updates are enabled, a loaded document is also
 * copied into a per-application cache directory. GetCatalog builds the catalog lazily from the
 * shared XmlDocument and namespace manager, using the localization, Base64/GZip decoding and
 * version parsing helpers below. It rebuilds whenever the controller's version changes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Xml;
using LannoRex.Api;
using LannoRex.Api.Properties;

[Marker]
internal class UpdateCatalogLoader
{
	private readonly XmlDocument document = new XmlDocument();
	private readonly UpdateController updateController;
	/// <summary>
	/// Set only from the downloader's own fatal flag when the download reports an error; load and
	/// validation errors leave it false.
	/// </summary>
	private bool hasFatalError;
	/// <summary>
	/// True when the download was cancelled; in that case no document is loaded and callers are
	/// expected to use the cached catalog instead.
	/// </summary>
	private bool usesCachedCatalog;
	/// <summary>
	/// Parsed from the catalog root during validation and passed into every UpdateInformation built
	/// later, so it is only meaningful after a successful load.
	/// </summary>
	private Guid applicationId;
	private Exception loadError;
	/// <summary>
	/// The controller version the current catalog was built for; GetCatalog compares against it to
	/// decide whether to rebuild.
	/// </summary>
	private Version catalogVersion;
	private UpdateCatalog catalog;
	/// <summary>
	/// Created on first use and bound to the document's NameTable, so every XPath query shares one
	/// prefix registration.
	/// </summary>
	private XmlNamespaceManager namespaceManager;

	public UpdateCatalogLoader(UpdateController controller, UpdateDownloader2 downloadResult)
	{
		if (controller == null)
		{
			// The controller is required because every later step reads its settings; the download
			// itself is started straight after this check by ReadCatalog.
			throw new ArgumentNullException(ResourceStrings.GetString("", 58456));
		}

		updateController = controller;
		ReadCatalog(downloadResult);
	}

	public bool HasFatalError
	{
		get
		{
			return hasFatalError;
		}
	}

	public bool UsesCachedCatalog
	{
		get
		{
			return usesCachedCatalog;
		}
	}

	public Exception LoadError
	{
		get
		{
			return loadError;
		}
	}

	internal static string GetCacheDirectory(UpdateController controller)
	{
		string str;

		// A null controller and an empty application id are rejected together, since the id is the
		// last path segment and an empty one would make all applications share one cache folder.
		if ((controller == null) ||
			(controller.ApplicationId == Guid.Empty))
		{
			throw new InvalidOperationException(ResourceStrings.GetString("", 60825));
		}

		// The result is LocalApplicationData, then two fixed segments, then the application id in
		// Guid's default hyphenated form.
		str = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), ResourceStrings.GetString("", 61353));
		str = Path.Combine(str, ResourceStrings.GetString("", 59485));
		str = Path.Combine(str, controller.ApplicationId.ToString());
		return str;
	}

	[Marker]
	internal static UpdateDownloader2 BuildUpdateSource(UpdateController controller)
	{
		// The source fetches the catalog file from the controller's update location with the
		// controller's credentials and proxy, in catalog scale mode; CombineLocation picks the
		// separator that suits the location.
		return UpdateDownloader2.Create(
			controller, controller.UpdateLocationUserName, controller.UpdateLocationPassword, controller.UpdateLocationDomain, controller.UseDefaultCredentialsOverHttp, ScaleMode.Catalog, controller.EffectiveProxy, CombineLocation(controller.UpdateLocation, ResourceStrings.GetString("", 63066)), null);
	}

	internal UpdateCatalog GetCatalog()
	{
		// A rebuild is needed on first call and whenever the controller's version differs from the
		// one the cached catalog was built for. Parsing depends on the document only, so
		// rebuilding gives the same entries again, built against the current controller state.
		if ((catalog == null) ||
			(updateController.Version != catalogVersion))
		{
			catalogVersion = updateController.Version;
			BuildCatalog();
		}

		return catalog;
	}

	private void ReadCatalog(UpdateDownloader2 downloadResult)
	{
		// The download runs synchronously here, so the constructor blocks until it finishes.
		downloadResult.Download();
		// An error takes precedence over cancellation; only a download with neither is parsed.
		if (downloadResult.Error != null)
		{
			hasFatalError = downloadResult.HasFatalError;
			SetError(downloadResult.Error);
		}
		else if (downloadResult.IsCancelled)
		{
			usesCachedCatalog = true;
		}
		else
		{
			LoadDocument(downloadResult.GetStream());
		}

		// Clearing the catalog makes the next GetCatalog call build it from the document just
		// read.
		catalog = null;
	}

	internal bool SaveDocument(string path)
	{
		if (document != null)
		{
			document.Save(Path.Combine(path, ResourceStrings.GetString("", 58755)));
			return true;
		}

		return false;
	}

	private void LoadDocument(Stream stream)
	{
		try
		{
			// With no resolver, external DTDs and entities referenced by the downloaded XML are
			// not fetched while loading.
			document.XmlResolver = null;
			document.Load(stream);
			if (updateController.EnableOfflineUpdates)
			{
				try
				{
					string path;

					path = GetCacheDirectory(updateController);
					if (!Directory.Exists(path))
					{
						Directory.CreateDirectory(path);
					}

					// The directory is resolved a second time here rather than reusing path; any
					// failure while creating or saving the cache is swallowed so that a fetched
					// catalog is still used.
					document.Save(Path.Combine(GetCacheDirectory(updateController), ResourceStrings.GetString("", 60064)));
				}
				catch (Exception)
				{
				}
			}
		}
		catch (XmlException e)
		{
			// Malformed XML and read failures become distinct error types, and returning early
			// skips application id validation because there is no usable document.
			SetError(new ValidationException(Resources.dcu, e));
			return;
		}
		catch (IOException e)
		{
			SetError(new DownloadException(Resources.cxp, e));
			return;
		}

		// Runs only after a successful parse; its errors are recorded through SetError rather than
		// thrown.
		ValidateApplicationId();
	}

	private void SetError(Exception exception)
	{
		// Only the most recent error is kept; a later call overwrites an earlier one.
		loadError = exception;
	}

	private void ValidateApplicationId()
	{
		XmlNode node;

		// Missing root node and missing id attribute both give the same validation error; an
		// unparsable Guid and a Guid that differs from the controller's give two other ones.
		node = document.SelectSingleNode(ResourceStrings.GetString("", 60708), GetNamespaceManager());
		if (node != null)
		{
			XmlAttribute attribute;

			attribute = node.Attributes[ResourceStrings.GetString("", 62273)];
			if (attribute != null)
			{
				try
				{
					// The parsed id is stored before the comparison, so on a mismatch the field
					// still holds the catalog's id.
					applicationId = new Guid(attribute.Value);
				}
				catch (FormatException e)
				{
					SetError(new ValidationException(Resources.dct, e));
					return;
				}
				catch (OverflowException e)
				{
					SetError(new ValidationException(Resources.dct, e));
					return;
				}

				if (applicationId != updateController.ApplicationId)
				{
					SetError(new ValidationException(Resources.csb));
				}
			}
			else
			{
				SetError(new ValidationException(Resources.cxo));
			}
		}
		else
		{
			SetError(new ValidationException(Resources.cxo));
		}
	}

	private XmlNamespaceManager GetNamespaceManager()
	{
		if (namespaceManager == null)
		{
			namespaceManager = new XmlNamespaceManager(document.NameTable);
			namespaceManager.AddNamespace(ResourceStrings.GetString("", 63531), ResourceStrings.GetString("", 63529));
		}

		return namespaceManager;
	}

	private void BuildCatalog()
	{
		Dictionary<Version, UpdateInformation> updateInformationMap;

		updateInformationMap = new Dictionary<Version, UpdateInformation>();
		// The catalog receives the dictionary while it is still empty and the loop below fills it
		// in place, so it must not be read before BuildSummary runs.
		catalog = new UpdateCatalog(updateInformationMap, ReadCaption(), ReadText(), ReadFontFamily(), ReadFontSize(), ReadItemKind());
		foreach (XmlNode node in document.SelectNodes(ResourceStrings.GetString("", 60229), GetNamespaceManager()))
		{
			UpdateInformation updateInformation;

			// Entries that fail to parse come back null and are skipped silently; two valid
			// entries with the same version would make Dictionary.Add throw ArgumentException.
			updateInformation = ReadUpdateInformation(catalog, node);
			if (updateInformation != null)
			{
				updateInformationMap.Add(updateInformation.Version, updateInformation);
			}
		}

		catalog.BuildSummary();
	}

	private ItemKind ReadItemKind()
	{
		XmlNode node;
		XmlAttribute attribute;

		node = document.SelectSingleNode(ResourceStrings.GetString("", 58390), GetNamespaceManager());
		attribute = node.Attributes[ResourceStrings.GetString("", 61312)];
		if (attribute != null)
		{
			// The comparison ignores case; any other value, or no attribute at all, falls back to
			// ItemKind.Local.
			if (string.Compare(attribute.Value, ResourceStrings.GetString("", 60051), StringComparison.OrdinalIgnoreCase) == 0)
			{
				return ItemKind.Full;
			}
			else if (string.Compare(attribute.Value, ResourceStrings.GetString("", 63055), StringComparison.OrdinalIgnoreCase) == 0)
			{
				return ItemKind.Snapshot;
			}
		}

		return ItemKind.Local;
	}

	private string ReadFontFamily()
	{
		XmlNode node;
		XmlAttribute attribute;

		node = document.SelectSingleNode(ResourceStrings.GetString("", 60254), GetNamespaceManager());
		attribute = node.Attributes[ResourceStrings.GetString("", 62685)];
		if (attribute != null)
		{
			string value;

			// An empty attribute counts as absent, so the resource default family is returned for
			// both.
			value = attribute.Value ?? string.Empty;
			if (!string.IsNullOrEmpty(value))
			{
				return value;
			}
		}

		return ResourceStrings.GetString("", 60872);
	}

	private float ReadFontSize()
	{
		XmlNode node;
		XmlAttribute attribute;

		node = document.SelectSingleNode(ResourceStrings.GetString("", 58739), GetNamespaceManager());
		attribute = node.Attributes[ResourceStrings.GetString("", 62250)];
		if (attribute != null)
		{
			string value;

			value = attribute.Value ?? string.Empty;
			if (!string.IsNullOrEmpty(value))
			{
				float result;

				// Only digits and a decimal point are accepted with invariant culture: "12.5"
				// parses, while "-1", "1,000" or " 12" fail and fall back to
				// HtmlTextFormatter.FontSize.
				if (float.TryParse(value, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out result))
				{
					return result;
				}
			}
		}

		return HtmlTextFormatter.FontSize;
	}

	private string ReadCaption()
	{
		XmlNode node;
		XmlAttribute attribute;
		string locale;
		Dictionary<string, string> caption;
		XmlNode captionNode;

		node = document.SelectSingleNode(ResourceStrings.GetString("", 61749), GetNamespaceManager());
		attribute = node.Attributes[ResourceStrings.GetString("", 58301)];
		if (attribute != null)
		{
			// The attribute value is the default caption, used when no localized caption matches
			// the current UI culture.
			locale = (attribute.Value ?? string.Empty).Trim();
		}
		else
		{
			locale = string.Empty;
		}

		caption = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		captionNode = node.SelectSingleNode(ResourceStrings.GetString("", 62838), GetNamespaceManager());
		if (captionNode != null)
		{
			foreach (XmlNode childNode in captionNode.SelectNodes(ResourceStrings.GetString("", 60212), GetNamespaceManager()))
			{
				attribute = childNode.Attributes[ResourceStrings.GetString("", 57727)];
				// Entries without a culture key are ignored, and for duplicate keys (compared
				// without case) the first one wins.
				if ((attribute != null) &&
					!string.IsNullOrEmpty(attribute.Value) &&
					!caption.ContainsKey(attribute.Value))
				{
					// Caption values are trimmed, unlike the text values read by ReadText.
					caption.Add(attribute.Value, (childNode.InnerText ?? string.Empty).Trim());
				}
			}
		}

		return GetLocalizedString(locale, caption);
	}

	private string ReadText()
	{
		XmlNode node;
		XmlAttribute attribute;
		string locale;
		Dictionary<string, string> text;
		XmlNode textNode;

		node = document.SelectSingleNode(ResourceStrings.GetString("", 63401), GetNamespaceManager());
		attribute = node.Attributes[ResourceStrings.GetString("", 58408)];
		if (attribute != null)
		{
			// Unlike the caption default, this value is not trimmed.
			locale = attribute.Value ?? string.Empty;
		}
		else
		{
			locale = string.Empty;
		}

		text = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		textNode = node.SelectSingleNode(ResourceStrings.GetString("", 57494), GetNamespaceManager());
		if (textNode != null)
		{
			foreach (XmlNode childNode in textNode.SelectNodes(ResourceStrings.GetString("", 61071), GetNamespaceManager()))
			{
				attribute = childNode.Attributes[ResourceStrings.GetString("", 59780)];
				if ((attribute != null) &&
					!string.IsNullOrEmpty(attribute.Value) &&
					!text.ContainsKey(attribute.Value))
				{
					text.Add(attribute.Value, childNode.InnerText);
				}
			}
		}

		// Decoding happens after selecting the localized string, so only the chosen variant is
		// decompressed.
		return Decompress(GetLocalizedString(locale, text));
	}

	private string Decompress(string value)
	{
		// Null and empty input are returned as is, without attempting Base64 decoding.
		if (string.IsNullOrEmpty(value))
		{
			return value;
		}

		using (MemoryStream decompressed = new MemoryStream())
		{
			try
			{
				// The string is treated as Base64 of GZip data holding UTF-8 text; buffered
				// copying in 4096-byte chunks continues until Read returns 0.
				using (MemoryStream input = new MemoryStream(Convert.FromBase64String(value)))
				using (GZipStream gzip = new GZipStream(input, CompressionMode.Decompress, leaveOpen: true))
				{
					byte[] buffer = new byte[4096];
					int count;

					while ((count = gzip.Read(buffer, 0, buffer.Length)) > 0)
					{
						decompressed.Write(buffer, 0, count);
					}
				}

				return Encoding.UTF8.GetString(decompressed.ToArray());
			}
			catch (Exception ex) when (ex is FormatException || ex is InvalidDataException || ex is IOException)
			{
				// Invalid Base64 or non-GZip data returns the original string, so plain
				// uncompressed text passes through unchanged.
				return value;
			}
		}
	}

	private static string GetLocalizedString(string defaultString, Dictionary<string, string> localizations)
	{
		CultureInfo culture;
		string str;

		culture = CultureInfo.CurrentUICulture;
		// Walks from the current UI culture up its parent chain until the invariant culture, for
		// example de-AT then de, returning the first matching entry.
		while (culture != null && culture != CultureInfo.InvariantCulture && culture != culture.Parent)
		{
			if (localizations.TryGetValue(culture.Name, out str))
			{
				// An empty localized value is used only when the default is empty too; otherwise
				// the search continues to the parent culture and finally to the default.
				if (!string.IsNullOrEmpty(str) || string.IsNullOrEmpty(defaultString))
				{
					return str;
				}
			}

			culture = culture.Parent;
		}

		return defaultString;
	}

	private UpdateInformation ReadUpdateInformation(UpdateCatalog catalogInfo, System.Xml.XmlNode node)
	{
		string versionString;
		Version version;
		DateTime releaseDate;
		string signature;
		XmlAttribute attribute;
		bool force;
		bool isTestUpdate;
		UpdateElevationType? elevationType;
		long sizeInBytes;
		string customData;
		string installerLocation;
		List<ReleaseInfo> installerList;
		string releaseNotes;
		Dictionary<string, string> releaseNotesMap;
		string releaseNotesHtml;
		Dictionary<string, string> releaseNotesHtmlMap;
		XmlNode childNode;

		installerList = new List<ReleaseInfo>();
		releaseNotesMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		releaseNotesHtmlMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		// A missing or unparsable version, release date or signature makes the whole entry
		// invalid, and null is returned so BuildCatalog skips it.
		attribute = node.Attributes[ResourceStrings.GetString("", 57790)];
		if (attribute != null)
		{
			versionString = attribute.Value ?? string.Empty;
			if (!TryParseVersion(versionString, out version))
			{
				return null;
			}
		}
		else
		{
			return null;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 58191)];
		if (attribute != null)
		{
			try
			{
				// The XML Schema date format is tried first in UTC mode; an invariant-culture
				// parse that assumes UTC is the fallback for other layouts.
				releaseDate = XmlConvert.ToDateTime(
					attribute.Value,
					XmlDateTimeSerializationMode.Utc);
			}
			catch (FormatException)
			{
				if (!DateTime.TryParse(
					attribute.Value,
					CultureInfo.InvariantCulture,
					DateTimeStyles.AssumeUniversal,
					out releaseDate))
				{
					return null;
				}
			}
		}
		else
		{
			return null;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 59338)];
		if (attribute != null)
		{
			signature = attribute.Value ?? string.Empty;
		}
		else
		{
			return null;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 59226)];
		if (attribute != null)
		{
			// A missing or non-boolean test flag means the update is not a test update.
			if (!bool.TryParse(attribute.Value ?? string.Empty, out isTestUpdate))
			{
				isTestUpdate = false;
			}
		}
		else
		{
			isTestUpdate = false;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 57730)];
		if (attribute != null)
		{
			// The force flag defaults to true when it is missing or not a valid boolean, the
			// opposite of the test flag's default.
			if (!bool.TryParse(attribute.Value ?? string.Empty, out force))
			{
				force = true;
			}
		}
		else
		{
			force = true;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 62239)];
		if (attribute != null)
		{
			// Values are compared exactly and with case; anything unrecognized leaves the
			// elevation type null.
			if (attribute.Value == ResourceStrings.GetString("", 63488))
			{
				elevationType = UpdateElevationType.None;
			}
			else if (attribute.Value == ResourceStrings.GetString("", 60902))
			{
				elevationType = UpdateElevationType.LannoRexUpdateService;
			}
			else if (attribute.Value == ResourceStrings.GetString("", 59129))
			{
				elevationType = UpdateElevationType.Uac;
			}
			else
			{
				elevationType = null;
			}
		}
		else
		{
			elevationType = null;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 60886)];
		if (attribute != null)
		{
			// A missing or non-numeric size is recorded as 0.
			if (!long.TryParse(attribute.Value ?? string.Empty, out sizeInBytes))
			{
				sizeInBytes = 0;
			}
		}
		else
		{
			sizeInBytes = 0;
		}

		attribute = node.Attributes[ResourceStrings.GetString("", 59598)];
		if (attribute != null)
		{
			installerLocation = attribute.Value ?? string.Empty;
		}
		else
		{
			// Null marks a missing installer location, while a present but empty attribute gives
			// an empty string.
			installerLocation = null;
		}

		childNode = node.SelectSingleNode(ResourceStrings.GetString("", 62213), GetNamespaceManager());
		if (childNode != null)
		{
			releaseNotes = (childNode.InnerText ?? string.Empty).Trim();
		}
		else
		{
			releaseNotes = string.Empty;
		}

		// The untranslated notes are stored under a fixed key so the map always has one entry
		// before any translations are added.
		releaseNotesMap.Add(ResourceStrings.GetString("", 59214), releaseNotes);
		childNode = node.SelectSingleNode(ResourceStrings.GetString("", 61667), GetNamespaceManager());
		if (childNode != null)
		{
			releaseNotesHtml = childNode.InnerText ?? string.Empty;
		}
		else
		{
			releaseNotesHtml = string.Empty;
		}

		// HTML notes may be stored as Base64 GZip; Decompress returns plain text unchanged.
		releaseNotesHtml = Decompress(releaseNotesHtml);
		releaseNotesHtmlMap.Add(ResourceStrings.GetString("", 59214), releaseNotesHtml);
		childNode = node.SelectSingleNode(ResourceStrings.GetString("", 59609), GetNamespaceManager());
		if (childNode != null)
		{
			customData = childNode.InnerText ?? string.Empty;
		}
		else
		{
			customData = string.Empty;
		}

		foreach (XmlNode installer in node.SelectNodes(ResourceStrings.GetString("", 59101), GetNamespaceManager()))
		{
			Version installerVersion;

			// Any installer element lacking a valid version rejects the whole update entry, not
			// just that installer.
			if (TryGetVersionAttribute(installer, ResourceStrings.GetString("", 57790), out installerVersion))
			{
				attribute = installer.Attributes[ResourceStrings.GetString("", 60305)];
				bool retries;

				if (attribute != null)
				{
					// A value that fails to parse leaves retries false, the same as a missing
					// attribute.
					bool.TryParse(attribute.Value, out retries);
				}
				else
				{
					retries = false;
				}

				installerList.Add(new ReleaseInfo(installerVersion, retries));
			}
			else
			{
				return null;
			}
		}

		XmlNode translationsNode = node.SelectSingleNode(ResourceStrings.GetString("", 62508), GetNamespaceManager());
		if (translationsNode != null)
		{
			foreach (XmlNode localizedNode in translationsNode.SelectNodes(ResourceStrings.GetString("", 58026), GetNamespaceManager()))
			{
				attribute = localizedNode.Attributes[ResourceStrings.GetString("", 62246)];
				// Translation entries need a non-empty culture key; a key already in the map,
				// including the fixed default key, is ignored.
				if ((attribute != null) &&
					!string.IsNullOrEmpty(attribute.Value) &&
					!releaseNotesMap.ContainsKey(attribute.Value))
				{
					releaseNotesMap.Add(attribute.Value, (localizedNode.InnerText ?? string.Empty).Trim());
				}
			}
		}

		// Picks the translation for the current UI culture, with the untranslated notes as
		// fallback.
		releaseNotes = GetLocalizedString(releaseNotes, releaseNotesMap);
		translationsNode = node.SelectSingleNode(ResourceStrings.GetString("", 62142), GetNamespaceManager());
		if (translationsNode != null)
		{
			foreach (XmlNode localizedNode in translationsNode.SelectNodes(ResourceStrings.GetString("", 58026), GetNamespaceManager()))
			{
				attribute = localizedNode.Attributes[ResourceStrings.GetString("", 62246)];
				if ((attribute != null) &&
					!string.IsNullOrEmpty(attribute.Value) &&
					!releaseNotesHtmlMap.ContainsKey(attribute.Value))
				{
					// Each translated HTML note is decompressed on its own before it is stored.
					releaseNotesHtmlMap.Add(attribute.Value, Decompress(localizedNode.InnerText));
				}
			}
		}

		releaseNotesHtml = GetLocalizedString(releaseNotesHtml, releaseNotesHtmlMap);
		return new UpdateInformation(
			version,
			releaseDate,
			releaseNotes,
			string.Empty,
			releaseNotesMap.Count > 1 ? releaseNotesMap : null,
			releaseNotesHtml,
			string.Empty,
			releaseNotesHtmlMap.Count > 1 ? releaseNotesHtmlMap : null,
			customData,
			GetUpdatePackageLocation(versionString),
			signature,
			sizeInBytes,
			installerLocation,
			applicationId,
			installerList.ToArray(),
			isTestUpdate,
			force,
			elevationType);
	}

	private static string CombineLocation(string uri1, string uri2)
	{
		if (uri1 == null)
		{
			uri1 = string.Empty;
		}

		StringBuilder str;
		char ch;

		str = new StringBuilder(uri1, uri1.Length + uri2.Length + 1);
		// The separator is '/' when the base starts with one of four resource prefixes or contains
		// a fifth resource marker, otherwise a backslash.
		if (uri1.StartsWith(ResourceStrings.GetString("", 58105), StringComparison.OrdinalIgnoreCase) ||
			uri1.StartsWith(ResourceStrings.GetString("", 59170), StringComparison.OrdinalIgnoreCase) ||
			uri1.StartsWith(ResourceStrings.GetString("", 63415), StringComparison.OrdinalIgnoreCase) ||
			uri1.StartsWith(ResourceStrings.GetString("", 63620), StringComparison.OrdinalIgnoreCase) ||
			uri1.IndexOf(ResourceStrings.GetString("", 60359), StringComparison.Ordinal) >= 0)
		{
			ch = '/';
		}
		else
		{
			ch = '\\';
		}

		// A separator is added only if the base is non-empty and does not already end with it:
		// "base" and "file" give "base" + separator + "file", and an empty base gives just "file".
		if ((uri1.Length > 0) &&
			(uri1[uri1.Length - 1] != ch))
		{
			str.Append(ch);
		}

		str.Append(uri2);
		return str.ToString();
	}

	private string GetUpdatePackageLocation(string fileVersion)
	{
		// The package path is the update location plus the version text with a fixed suffix
		// appended.
		return CombineLocation(updateController.UpdateLocation, fileVersion + ResourceStrings.GetString("", 59900));
	}

	private static bool TryGetVersionAttribute(XmlNode node, string name, out Version value)
	{
		XmlAttribute attribute;

		attribute = node.Attributes[name];
		if (attribute != null)
		{
			// A missing attribute and an unparsable value both return false with a null value.
			return TryParseVersion(attribute.Value, out value);
		}

		value = null;
		return false;
	}

	private static bool TryParseVersion(string versionString, out Version value)
	{
		// Empty strings skip parsing; the three caught exceptions cover too few or too many
		// components, non-numeric parts and values out of range, all reported as false.
		if (!string.IsNullOrEmpty(versionString))
		{
			try
			{
				value = new Version(versionString);
				return true;
			}
			catch (ArgumentException)
			{
			}
			catch (FormatException)
			{
			}
			catch (OverflowException)
			{
			}
		}

		value = null;
		return false;
	}

	public static bool IsWithinWindow(DateTime postedUtc, int hours, DateTime utcNow, int bucket)
	{
		DateTime minLocalTime;
		DateTime maxLocalTime;

		// True when postedUtc plus hours is earlier than now in UTC; failing that, true when now
		// is later than postedUtc plus bucket. For example, posted 00:00, hours 24, bucket 12, now
		// 13:00: 24:00 is not before 13:00, but 13:00 is after 12:00, so the result is true.
		minLocalTime = postedUtc.AddHours(hours);
		// ToUniversalTime leaves a UTC value unchanged but converts Local and Unspecified values
		// as local time.
		maxLocalTime = utcNow.ToUniversalTime();
		if (minLocalTime.CompareTo(maxLocalTime) < 0)
		{
			return true;
		}

		return maxLocalTime.CompareTo(postedUtc.AddHours(bucket)) > 0;
	}
}
