/*
 * Builds settings and in-memory files for the ElveNix tests. It makes SyncData with default
 * limits, extractor scopes, regex and metadata extractors, attachments, and zip, OLE and OOXML
 * containers. Tests change the returned objects, such as sync.Options or SashimiHost, after
 * building them.
 */
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using ElveNix.IO;
using OpenMcdf;

namespace Zenbetra.Tests.ElveNixParts
{
    /// <summary>Settings and files made on the fly for the ElveNix tests.</summary>
    internal static class Make
    {
        /// <summary>
        /// Default limits are CompressionDepth 2, FolderDepth 10 and MaxSubFiles 100, and
        /// LowercaseRegex is on. Tests that check limits overwrite Options.
        /// </summary>
        public static SyncData Sync(params Extractor[] extractors) => new SyncData
        {
            Extractors = extractors.ToList(),
            Options = new AttachmentOptions { CompressionDepth = 2, FolderDepth = 10, MaxSubFiles = 100 },
            LowercaseRegex = true,
        };

        /// <summary>
        /// Each location becomes a Scope with no other setting.
        /// </summary>
        public static List<Scope> At(params LocationType[] locations) => locations.Select(l => new Scope { Location = l }).ToList();

        /// <summary>
        /// Each pattern becomes one RegexStep, in the given order, so several patterns form a chain
        /// where each step runs on the previous step's matches.
        /// </summary>
        public static ExtractorRegex Regex(string id, LocationType location, params string[] steps) => new ExtractorRegex
        {
            Id = id, Method = MethodType.regex, Scopes = At(location), Steps = steps.Select(s => new RegexStep { Regex = s }).ToList(),
        };

        public static ExtractorMetaData MetaData(string id) => new ExtractorMetaData { Id = id, Method = MethodType.metadata, Scopes = At(LocationType.attachment_content) };

        public static byte[] Utf8(string text) => Encoding.UTF8.GetBytes(text);

        /// <summary>
        /// Id and Name are both the file name.
        /// </summary>
        public static Attachment File(string name, byte[] bytes) => new Attachment { Id = name, Name = name, Bytes = bytes };

        public static byte[] Zip(params (string name, string text)[] entries) =>
            Zip(entries.Select(e => (e.name, Utf8(e.text))).ToArray());

        public static byte[] Zip(params (string name, byte[] bytes)[] entries)
        {
            var memory = new MemoryStream();
            // leaveOpen lets disposal of the archive write its central directory into the
            // MemoryStream before ToArray reads it. Entry names may include folders.
            using (var zip = new ZipArchive(memory, ZipArchiveMode.Create, true))
                foreach (var (name, bytes) in entries)
                    using (var stream = zip.CreateEntry(name).Open())
                        stream.Write(bytes, 0, bytes.Length);
            return memory.ToArray();
        }

        /// <summary>An OLE compound file holding the given streams at its root.</summary>
        public static byte[] Ole(params (string name, byte[] bytes)[] streams)
        {
            var memory = new MemoryStream();
            // LeaveOpen keeps the MemoryStream usable after disposing the root storage has flushed
            // the streams. All streams sit at the root of a version 3 file.
            using (var root = RootStorage.Create(memory, Version.V3, StorageModeFlags.LeaveOpen))
                foreach (var (name, bytes) in streams)
                    using (var stream = root.CreateStream(name))
                        stream.Write(bytes, 0, bytes.Length);
            return memory.ToArray();
        }

        /// <summary>An OOXML package whose _rels/.rels points at the given main part.</summary>
        public static byte[] Ooxml(string mainPart, params (string name, string text)[] parts) =>
            Zip(new[] { ("_rels/.rels", "<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\">" +
                "<Relationship Id=\"rId1\" Type=\"officeDocument\" Target=\"" + mainPart + "\"/></Relationships>") }.Concat(parts).ToArray());
    }
}
