/*
 * Reads a PDF's structure from a seekable stream. ReadHeader checks the signature, FindStartXref
 * finds the last startxref offset, and ReadCrossReferences follows xref tables and xref streams
 * through their XRefStm and Prev links. Along the way it fills the objects array of
 * CrossReferenceEntry slots and the trailerStreams list. ResolveReference then parses objects on
 * demand from those slots, caches each one in the slot's ObjectEncryptionKey, and unpacks object
 * streams when needed. The other methods walk the catalog and the page tree, swapping indirect
 * references for resolved objects in place, and collect page leaves into pageNodes and
 * pageNodeNumbers. They also copy inherited boxes and resources onto pages and build page
 * dictionaries, all through the one stream, parser and 1 MiB buffer.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;
    using Mivoza.Pdf.Core.Security;

    partial class PdfAdvFileReader
    {
        /// <summary>
        /// Checks if file is valid pdf file and detects pdf version.
        /// </summary>
        /// <returns>
        /// True if file is valid pdf file; otherwise false.
        /// </returns>
        internal bool ReadHeader()
        {
            // The whole check works on the first 1 KiB of the file, read into the shared buffer.
            this.stream.Seek(0, SeekOrigin.Begin);

            this.stream.Read(buffer, 0, 1 * 1024);

            // "%PDF-"
            byte[] firstLineSignature = new byte[] { 37, 80, 68, 70, 45 };
            // The signature is searched anywhere in that kilobyte, not only at offset 0, so bytes
            // before "%PDF-" are tolerated.
            int index = PdfSyntax.IndexOf(buffer, 0, firstLineSignature);

            if (index >= 0)
            {
                // The version is the three bytes after the five-byte signature; for "%PDF-1.7"
                // this gives "1.7".
                this.versionString = PdfDocEncoding.Instance.GetString(buffer, index + 5, 3);
            }

            return index >= 0;
        }

        /// <summary>
        /// Detects file startxref position
        /// </summary>
        /// <returns>
        /// startxref position
        /// </returns>
        internal long FindStartXref()
        {
            // Only the final 4096 bytes are examined, so a startxref keyword earlier than that is
            // not seen.
            byte[] pdfBody = new byte[4096];
            long startxPosition = -1;

            // For a file shorter than the window the read starts at 0, and the read count below
            // then bounds the scan.
            long seekPosition = this.stream.Length < pdfBody.Length ? 0 : this.stream.Length - pdfBody.Length;
            this.stream.Seek(seekPosition, SeekOrigin.Begin);

            int read = this.stream.Read(pdfBody, 0, pdfBody.Length);

            if (read > 0)
            {
                // "startxref"
                byte[] startxrefTokenBytes = new byte[] { 115, 116, 97, 114, 116, 120, 114, 101, 102 };
                // The scan runs backwards from the last position where the nine-byte keyword still
                // fits, so the last startxref in the file wins over earlier ones left by
                // incremental updates.
                for (int i = read - startxrefTokenBytes.Length; i >= 0; i--)
                {
                    bool found = PdfSyntax.BytesEqual(pdfBody, i, startxrefTokenBytes, 0, startxrefTokenBytes.Length);
                    if (found)
                    {
                        // Steps past the nine bytes of the keyword, then past any whitespace, to
                        // the first digit of the offset.
                        i += 9;
                        while (i < read && PdfSyntax.IsWhiteSpace(pdfBody[i]))
                        {
                            i++;
                        }

                        int startxrefTokenStart = i;
                        // Collects the ASCII digits 0 to 9; for "startxref\n116\n%%EOF" the number
                        // parsed is 116.
                        while (i < read && pdfBody[i] >= 48 && pdfBody[i] <= 57)
                        {
                            i++;
                        }

                        startxPosition = (long)PdfStringHelper.ParseNumber(pdfBody, startxrefTokenStart, i - startxrefTokenStart);
                        break;
                    }
                }
            }

            // Stays -1 when no keyword was found; Load treats anything not above 0 as failure.
            return startxPosition;
        }

        /// <summary>
        /// Decodes document refrence tables and trailer
        /// </summary>
        internal bool ReadCrossReferences(byte[] buffer, long startxPosition)
        {
            /*
             * A conforming reader should read a file's cross-reference section and
             * trailer as follows:
    1. Read the last line of the file, containing only the token
        startxref as demonstrated in the example shown in 7.5.5, "File Trailer."
    2. One line above that is the byte offset from the beginning of the file to
        the beginning of the cross-reference section (denoted by xref in
        documents written to conform to previous versions of this standard). Jump
        (that is, seek) to that location in the file.
    3. If the file has more than one cross-reference table section, the
        document or an update to the document shall contain a hybrid-reference
        file as described in 7.5.8.4, "Compatibility with Applications that do not
        Support Compressed Reference Streams."
    4. Confirm that this location is the beginning of a cross-reference section.
        Normally, this location is marked by the xref keyword, but a file with
        cross-reference streams contains an indirect object instead. The
        cross-reference stream dictionary serves the same function as do the
        trailer dictionary and cross-reference section when cross-reference
        streams are used.
    5. Read the cross-reference information.
    6. If there is a Prev entry in the cross-reference stream dictionary or a prior
        cross-reference keyword followed by a trailer dictionary, jump back to
        step 2 using this Prev entry or the byte returned by the prior cross-
        reference keyword as the startxref value.
    7. If there is an XRefStm key in a cross-reference stream dictionary, jump to
        the location pointed by the XRefStm entry before continuing to step 8.
    8. Use the information in the trailer dictionary or cross-reference stream
        dictionary as described in 7.5.5, "File Trailer".
    9. The trailer of a hybrid-reference file (described in
        7.5.8.4, "Compatibility with Applications that do not Support Compressed
        Reference Streams") contains an additional entry—XRefStm—whose
        value is the file location of a cross-reference stream containing objects
        that were moved into object streams. Jump to this location the next time a
        cross-reference section is read. When finished, continue to step 5.
            */

            return this.ReadCrossReferences(buffer, startxPosition, new HashSet<long>());
        }

        private bool ReadCrossReferences(byte[] buffer, long startxPosition, HashSet<long> visitedOffsets)
        {
            // Each section offset is processed at most once, so a Prev or XRefStm chain that loops
            // back ends here and counts as success.
            if (!visitedOffsets.Add(startxPosition))
            {
                return true;
            }

            if (this.ReadCrossReferenceSection(buffer, startxPosition))
            {
                // ReadCrossReferenceSection appends the trailer of the section it just read, so
                // the last list element is this section's trailer.
                PdfCosStream trailerStream = this.trailerStreams[this.trailerStreams.Count - 1];
                // XRefStm is followed before Prev. Since entries are only written into empty
                // slots, the hybrid stream's entries for this revision take precedence over those
                // of older sections.
                long xrefStm = (long)trailerStream.GetKeyValueAsNumber("/XRefStm", -1d);
                if (xrefStm > 0 && !this.ReadCrossReferences(buffer, xrefStm, visitedOffsets))
                {
                    return false;
                }

                // Example: startxref 5000 with /Prev 1200 reads 5000 first, then 1200. Objects
                // defined in both keep the 5000 entry, and trailerStreams[0] is the 5000 trailer.
                long prev = (long)trailerStream.GetKeyValueAsNumber("/Prev", -1d);
                if (prev > 0 && !this.ReadCrossReferences(buffer, prev, visitedOffsets))
                {
                    return false;
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Reads all cross reference sections and trailers.
        /// </summary>
        internal bool ReadCrossReferenceSection(byte[] buffer, long startxPosition)
        {
            bool success = false;
            // Offsets come from the file itself; Load later checks only the resulting object
            // offsets against the stream length.
            this.stream.Seek(startxPosition, SeekOrigin.Begin);

            int nextChar = this.stream.ReadByte();
            while (PdfSyntax.IsWhiteSpace(nextChar))
            {
                nextChar = this.stream.ReadByte();
            }

            // Steps back one byte so the table or stream reader sees the first non-whitespace
            // character again.
            this.stream.Seek(-1, SeekOrigin.Current);

            // An ASCII 'x' starts the xref keyword of a classic table; a digit starts the "num gen
            // obj" header of a cross-reference stream. Anything else fails the section.
            if (nextChar == 120)
            {
                success = this.ReadCrossReferenceTable(buffer);
            }
            else if (nextChar >= 48 && nextChar <= 57)
            {
                success = this.ReadCrossReferenceStream(buffer);
            }

            return success;
        }

        /// <summary>
        /// Reads cross reference table and trailer until all trailers are consumed.
        /// </summary>
        /// <returns>
        /// True if cross reference section is read ok; otherwise false.
        /// </returns>
        private bool ReadCrossReferenceTable(byte[] buffer)
        {
            // "xref"
            byte[] xrefToken = new byte[] { 120, 114, 101, 102 };
            // The first line must contain "xref"; the subsection headers that follow are read
            // through the tokenizer.
            this.stream.ReadLine(buffer);

            if (PdfSyntax.IndexOf(buffer, 0, xrefToken) == -1)
            {
                return false;
            }

            PdfTokenType type;
            while (true)
            {
                this.parser.Tokenizer.SkipWhiteSpace();

                int peek = this.stream.Peek();
                // Subsections continue while the next character is a digit, so the first
                // non-digit, normally the trailer keyword, ends the loop.
                if (peek < 48 || peek > 57)
                {
                    break;
                }

                int read = this.parser.Tokenizer.NextToken(buffer, out type);
                // A token type of 0 is what the code accepts as a number; any other token in a
                // header or entry fails the whole section.
                if (type != 0)
                {
                    return false;
                }

                int first = (int)PdfStringHelper.ParseNumber(buffer, 0, read);
                read = this.parser.Tokenizer.NextToken(buffer, out type);
                if (type != 0)
                {
                    return false;
                }

                int count = (int)PdfStringHelper.ParseNumber(buffer, 0, read);

                // Rejects negative values and any range whose end exceeds the stream length in
                // bytes. This bounds how far EnsureObjectCount can grow the objects array.
                if (first < 0 || count < 0 || (long)first + count > this.stream.Length)
                {
                    return false;
                }

                this.EnsureObjectCount(first + count);

                for (int i = first; i < first + count; i++)
                {
                    read = this.parser.Tokenizer.NextToken(buffer, out type);
                    if (type != 0)
                    {
                        return false;
                    }

                    long punkt = (long)PdfStringHelper.ParseNumber(buffer, 0, read);

                    read = this.parser.Tokenizer.NextToken(buffer, out type);
                    if (type != 0)
                    {
                        return false;
                    }

                    int generation = (int)PdfStringHelper.ParseNumber(buffer, 0, read);

                    // Only the first byte of this token is used, as the entry type stored in the
                    // CrossReferenceEntry.
                    read = this.parser.Tokenizer.NextToken(buffer, out type); // Entry flag n or f.

                    char exitDrive = (char)buffer[0];

                    // A subsection that claims to start at 1 but whose first entry is the head of
                    // the free list (offset 0, generation 65535, 'f') is renumbered from 0. This
                    // entry goes into slot 0 and numbering continues from there.
                    if (punkt == 0 && generation == 65535 && exitDrive == 'f' && i == 1)
                    {
                        i = 0;
                    }

                    // A slot already filled by a newer section, which ReadCrossReferences reads
                    // first, is never overwritten.
                    if (this.objects[i] == null)
                    {
                        this.objects[i] = new CrossReferenceEntry(punkt, generation, exitDrive);
                    }
                }
            }

            // Read "trailer"
            this.parser.Tokenizer.NextToken(buffer, out type);
            // After the entries, the code requires the logToken type, which it reads as the
            // trailer keyword, and then the nextOutput type, which it reads as the dictionary
            // opener.
            if (type != PdfTokenType.logToken)
            {
                return false;
            }

            this.parser.Tokenizer.NextToken(buffer, out type); // Dictionary
            if (type != PdfTokenType.nextOutput)
            {
                return false;
            }

            // The trailer dictionary is converted to a PdfCosStream so both kinds of sections
            // share one trailer list type.
            PdfCosDictionary trailerDictionary = this.parser.ParseDictionary(buffer, 0, 0);
            if (trailerDictionary == null)
            {
                return false;
            }

            PdfCosStream trailerStream = trailerDictionary.AsStream();
            this.trailerStreams.Add(trailerStream);

            return true;
        }

        /// <summary>
        /// Reads xref stream.
        /// </summary>
        /// <returns>
        /// True if cross reference stream is read ok; otherwise false.
        /// </returns>
        internal bool ReadCrossReferenceStream(byte[] buffer)
        {
            bool success = false;

            // The xref stream's own dictionary serves as the trailer, so it is appended to
            // trailerStreams like a table trailer.
            PdfCosStream xrefStream = this.parser.ParseObject(buffer) as PdfCosStream;
            if (xrefStream != null)
            {
                // Records that at least one cross-reference stream was read; ProcessStub exposes
                // this flag.
                this.knownStream = true;
                this.trailerStreams.Add(xrefStream);

                int size = xrefStream.GetKeyValueAsInteger("/Size", 0);
                // A /Size above the file length in bytes is taken as corrupt, which keeps array
                // growth bounded.
                if (size < 0 || size > this.stream.Length)
                {
                    return false;
                }

                this.EnsureObjectCount(size);

                // The xref stream's own object number may be at or past /Size, so the array is
                // grown to hold it, again bounded by the file length.
                if (xrefStream.ParsedObjectNumber >= this.objects.Length)
                {
                    if (xrefStream.ParsedObjectNumber >= this.stream.Length)
                    {
                        return false;
                    }

                    this.EnsureObjectCount(xrefStream.ParsedObjectNumber + 1);
                }

                PdfCosArray wArray = xrefStream["/W"] as PdfCosArray;
                if (wArray != null)
                {
                    // /W gives the byte widths of the three fields of each entry; a missing /W
                    // leaves success false.
                    int width1 = wArray.GetElementAsInteger(0);
                    int width2 = wArray.GetElementAsInteger(1);
                    int width3 = wArray.GetElementAsInteger(2);

                    PdfBlockStream decodedXrefStream = xrefStream.DecodedStream as PdfBlockStream;
                    PdfCosArray indexArray = xrefStream["/Index"] as PdfCosArray;
                    // Without /Index the stream covers objects 0 to Size-1 as one subsection.
                    if (indexArray == null)
                    {
                        success = this.ReadCrossReferenceStreamEntries(decodedXrefStream, 0, size, width1, width2, width3);
                    }
                    else
                    {
                        // /Index is read as pairs of (first object, entry count). All pairs read
                        // sequentially from the same decoded stream, and success reflects the last
                        // pair.
                        for (int indexArrayIndex = 0; indexArrayIndex < indexArray.Length; indexArrayIndex += 2)
                        {
                            int first = indexArray.GetElementAsInteger(indexArrayIndex);
                            int entries = indexArray.GetElementAsInteger(indexArrayIndex + 1);

                            if (first < 0 || entries < 0 || (long)first + entries > this.stream.Length)
                            {
                                return false;
                            }

                            this.EnsureObjectCount(first + entries);

                            success = this.ReadCrossReferenceStreamEntries(decodedXrefStream, first, entries, width1, width2, width3);
                        }
                    }
                }
            }

            return success;
        }

        /// <summary>
        /// Processes xref entries.
        /// </summary>
        internal bool ReadCrossReferenceStreamEntries(PdfBlockStream decodedXrefStream, int first, int entries, int width1, int width2, int width3)
        {
            // Each field is read big-endian over its width. With /W [1 2 1], the bytes 01 00 0F 00
            // give type 1, field1 15 and field2 0.
            for (int i = first; i < first + entries; i++)
            {
                int type = 0;
                int field1 = 0;
                int field2 = 0;

                for (int byteCounter = 0; byteCounter < width1; byteCounter++)
                {
                    type = (type << 8) + decodedXrefStream.ReadByte();
                }

                for (int byteCounter = 0; byteCounter < width2; byteCounter++)
                {
                    field1 = (field1 << 8) + decodedXrefStream.ReadByte();
                }

                for (int byteCounter = 0; byteCounter < width3; byteCounter++)
                {
                    field2 = (field2 << 8) + decodedXrefStream.ReadByte();
                }

                // As with tables, only empty slots are filled, so older sections never replace
                // newer entries. The bytes are still consumed to keep the stream aligned.
                if (this.objects[i] == null)
                {
                    // A type field of width 0 defaults to 1, stored as 'n'. Type 0 becomes 'f',
                    // type 2 becomes 'o' (compressed in an object stream), and any other type
                    // becomes '\0', which ResolveReference leaves unresolved.
                    char objectType = width1 == 0 ? 'n' : type == 0 ? 'f' : type == 1 ? 'n' : type == 2 ? 'o' : '\0';
                    // For 'n' entries field1 is the byte offset. For 'o' entries it is the
                    // containing object stream's number, which ResolveReference reads back from
                    // the entry's ObjectNumber.
                    long punkt = width2 == 0 ? 0 : field1;
                    int generation = width3 == 0 ? 0 : field2;
                    this.objects[i] = new CrossReferenceEntry(punkt, generation, objectType);
                }
            }

            return true;
        }

        /// <summary>
        /// Resolves an indirect reference
        /// </summary>
        /// <param name="reference">
        /// The reference.
        /// </param>
        /// <returns>
        /// The <see cref="PdfCosObject"/>.
        /// </returns>
        internal PdfCosObject ResolveReference(PdfCosIndirectReference reference, PdfSecurityHandler securityHandler)
        {
            PdfCosObject obj = null;

            // Object 0 and numbers beyond the array return null, as do slots with no entry.
            long objectNumber = (long)reference.RefValue;

            if (objectNumber > 0 && objectNumber < this.objects.Length)
            {
                CrossReferenceEntry entry = this.objects[objectNumber];
                if (entry != null)
                {
                    // The parsed object is cached on the entry, so each object is parsed or
                    // unpacked at most once until a caller clears the cache.
                    obj = entry.ObjectEncryptionKey;
                    if (obj == null)
                    {
                        switch (entry.BuildAction)
                        {
                            case 'n':
                                // For 'n' entries the entry's ObjectNumber holds the byte offset
                                // where the object starts.
                                this.stream.Seek(entry.ObjectNumber, SeekOrigin.Begin);

                                obj = this.parser.ParseObject(this.buffer);
                                PdfCosStream stream = obj as PdfCosStream;
                                if (stream != null)
                                {
                                    // Stream data is loaded here only when the parser left it
                                    // unloaded and /Length is an indirect reference. The length
                                    // object is resolved first, which moves the stream, so the
                                    // code seeks back to StreamOffset afterwards.
                                    if (stream.StreamOffset > 0 && stream.InternalStream == null)
                                    {
                                        PdfCosIndirectReference lengthReference = stream[PdfNames.Length] as PdfCosIndirectReference;
                                        if (lengthReference != null)
                                        {
                                            PdfCosNumber streamLength = this.ResolveReference(lengthReference, securityHandler) as PdfCosNumber;
                                            if (streamLength != null)
                                            {
                                                this.stream.Seek((long)stream.StreamOffset, SeekOrigin.Begin);
                                                stream.InternalStream = this.parser.LoadStream((int)streamLength.Value, (int)stream.ParsedObjectNumber, (int)stream.GenerationNumber, securityHandler, this.buffer);
                                            }
                                        }
                                    }
                                }

                                break;
                            case 'o':
                                // The object stream is resolved with generation 0, and
                                // LoadObjectStream fills the cache of every entry that points into
                                // that stream, this one included.
                                PdfCosIndirectReference reference1 = new PdfCosIndirectReference((int)entry.ObjectNumber, 0);
                                PdfCosStream objectStream = this.ResolveReference(reference1, securityHandler) as PdfCosStream;
                                this.LoadObjectStream(objectStream, (int)objectNumber);
                                obj = this.objects[objectNumber].ObjectEncryptionKey;

                                // A dictionary from an object stream is wrapped in a
                                // PdfCosDictionaryContainer carrying this object number. This
                                // mirrors the numbered containers that other methods cast
                                // Cos-typed objects to.
                                PdfCosDictionary dictionary = obj as PdfCosDictionary;
                                if (dictionary != null)
                                {
                                    PdfCosDictionaryContainer trailer = new PdfCosDictionaryContainer(dictionary);
                                    trailer.ParsedObjectNumber = objectNumber;
                                    trailer.OriginalObjectNumber = objectNumber;
                                    this.objects[objectNumber].ObjectEncryptionKey = trailer;
                                    obj = trailer;
                                }

                                break;
                            case 'f':
                                // A free entry resolves to the shared null object rather than
                                // null, so it is cached like any other result.
                                obj = PdfCosNull.Null;
                                break;
                        }

                        entry.ObjectEncryptionKey = obj;
                    }
                }
            }

            return obj;
        }

        /// <summary>
        /// Decodes obj stream and assigns values to local objects.
        /// </summary>
        /// <param name="objectStream">
        /// The object Stream.
        /// </param>
        private void LoadObjectStream(PdfCosStream objectStream, int objectNumber)
        {
            // /N is the number of objects in the stream and /First is the offset of the first
            // object within the decoded data; the object-number and offset pairs come before it.
            int n = objectStream.GetKeyValueAsInteger("/N", 0);
            int first = objectStream.GetKeyValueAsInteger("/First", 0);

            int[] objNumbers = new int[n];
            int[] offsets = new int[n];

            PdfBlockStream decodedObjStm = objectStream.DecodedStream as PdfBlockStream;
            CosObjectParser reader = new CosObjectParser(decodedObjStm);
            PdfTokenType tokenType = PdfTokenType.activeValues;
            // The header holds N pairs of integers. A pair with a non-number token leaves its
            // object number 0, which the range check below then rejects.
            for (int i = 0; i < n; i++)
            {
                int read = reader.Tokenizer.NextToken(this.buffer, out tokenType);
                if (tokenType == 0)
                {
                    objNumbers[i] = (int)PdfStringHelper.ParseNumber(this.buffer, 0, read);
                }

                read = reader.Tokenizer.NextToken(this.buffer, out tokenType);
                if (tokenType == 0)
                {
                    offsets[i] = (int)PdfStringHelper.ParseNumber(this.buffer, 0, read);
                }
            }

            for (int i = 0; i < n; i++)
            {
                PdfCosObject obj;
                // Object numbers outside 1 to Length-1 throw, with the valid range in the message.
                if (objNumbers[i] < 1 || (objNumbers[i] >= this.objects.Length))
                {
                    throw new PdfInvalidDataException(string.Format(CultureInfo.InvariantCulture, "Object {0} is out of range (1..{1})", objNumbers[i], this.objects.Length - 1));
                }

                // Offsets in the header are relative to /First. For /First 40 and offset 15, the
                // object is parsed from position 55 of the decoded data.
                decodedObjStm.Seek(first + offsets[i], SeekOrigin.Begin);
                obj = reader.ParseObjectRef(this.buffer, objNumbers[i]);

                // An object is stored only if its entry still says it lives in this object stream.
                // Objects that a newer revision moved elsewhere keep their own entries.
                if (this.objects[objNumbers[i]].BuildAction == 'o' && this.objects[objNumbers[i]].ObjectNumber == objectStream.ParsedObjectNumber)
                {
                    this.objects[objNumbers[i]].ObjectEncryptionKey = obj;
                }
            }
        }

        /// <summary>
        /// Resolves all indirect references.
        /// </summary>
        internal void ResolveAllReferences()
        {
            // Only objects already cached are walked; unparsed entries stay untouched.
            for (int i = 0; i < this.objects.Length; i++)
            {
                if (this.objects[i] == null || this.objects[i].ObjectEncryptionKey == null)
                {
                    continue;
                }

                switch (this.objects[i].ObjectEncryptionKey.Type)
                {
                    case PdfCosObjectType.Cos:
                    case PdfCosObjectType.Dictionary:
                        // References are replaced in place with their resolved objects; the
                        // resolved objects are not descended into, so recursion follows only
                        // directly nested dictionaries and arrays.
                        this.ResolveDictionaryReferences(this.objects[i].ObjectEncryptionKey as PdfCosDictionary);
                        break;
                    case PdfCosObjectType.Array:
                        this.ResolveArrayReferences(this.objects[i].ObjectEncryptionKey as PdfCosArray);
                        break;
                }
            }
        }

        /// <summary>
        /// Iterates recursively dictionary and resolves indirect references
        /// </summary>
        private void ResolveDictionaryReferences(PdfCosDictionary dictionary)
        {
            // The keys are copied to an array first, because values are replaced while iterating.
            string[] keys = dictionary.Keys;
            foreach (string key in keys)
            {
                switch (dictionary[key].Type)
                {
                    case PdfCosObjectType.IndirectReference:
                        PdfCosObject resolved = this.ResolveReference(dictionary[key] as PdfCosIndirectReference, this.securityHandler);
                        if (resolved == null)
                        {
                            // An unresolvable reference becomes the shared null object, so no
                            // reference is left behind.
                            resolved = PdfCosNull.Null;
                        }

                        dictionary[key] = resolved;
                        break;
                    case PdfCosObjectType.Dictionary:
                        this.ResolveDictionaryReferences(dictionary[key] as PdfCosDictionary);
                        break;
                    case PdfCosObjectType.Array:
                        this.ResolveArrayReferences(dictionary[key] as PdfCosArray);
                        break;
                }
            }
        }

        /// <summary>
        /// Iterates recursively array and resolves indirect references.
        /// </summary>
        /// <param name="array">
        /// The array.
        /// </param>
        private void ResolveArrayReferences(PdfCosArray array)
        {
            for (int i = 0; i < array.Length; i++)
            {
                switch (array[i].Type)
                {
                    case PdfCosObjectType.IndirectReference:
                        PdfCosObject resolved = this.ResolveReference(array[i] as PdfCosIndirectReference, this.securityHandler);
                        if (resolved == null)
                        {
                            resolved = PdfCosNull.Null;
                        }

                        array[i] = resolved;
                       
                        break;
                    case PdfCosObjectType.Dictionary:
                        this.ResolveDictionaryReferences(array[i] as PdfCosDictionary);
                        break;

                    case PdfCosObjectType.Array:
                        this.ResolveArrayReferences(array[i] as PdfCosArray);
                        break;
                }
            }
        }

        /// <summary>
        /// Navigates all page tree and set object ids.
        /// </summary>
        private void NumberPageTree(PdfCosDictionary dictionary)
        {
            // /Visited is a temporary marker key that stops the walk when the page tree contains a
            // cycle; it is removed again before returning.
            if (dictionary["/Visited"] != null)
            {
                return;
            }

            dictionary["/Visited"] = PdfCosNull.Null;

            PdfCosArray kids = dictionary[PdfNames.Kids] as PdfCosArray;
            if (kids == null)
            {
                PdfCosIndirectReference reference = dictionary[PdfNames.Kids] as PdfCosIndirectReference;
                if (reference != null)
                {
                    kids = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                }
            }

            // When Kids has as many entries as /Count, the kids are taken to be the pages
            // themselves and are appended to pageNodes unresolved. Otherwise each referenced kid
            // is resolved, put into Kids and walked.
            int count = dictionary.GetKeyValueAsInteger("/Count", 0);
            if (kids != null)
            {
                if (kids.Length != count)
                {
                    for (int i = 0; i < kids.Length; i++)
                    {
                        PdfCosIndirectReference kid = kids[i] as PdfCosIndirectReference;
                        if (kid != null)
                        {
                            PdfCosObject kidObject = this.ResolveReference(kid, this.securityHandler);
                            if (kidObject != null)
                            {
                                kids[i] = kidObject;
                                this.NumberPageTree(kidObject as PdfCosDictionaryContainer);
                            }
                        }
                    }

                    // IsDirty is reset after the in-place replacements, so resolving references
                    // alone does not mark the node as changed.
                    kids.IsDirty = false;
                }
                else
                {
                    for (int i = 0; i < kids.Length; i++)
                    {
                        this.pageNodes.Add(kids[i]);
                    }
                }
            }

            dictionary.RemoveKey("/Visited");

            dictionary.IsDirty = false;
        }

        /// <summary>
        /// Navigates all page tree and set object ids and retrieve page nodes objects.
        /// </summary>
        private void CollectPageNodes(PdfCosDictionary dictionary)
        {
            if (dictionary["/Visited"] != null)
            {
                return;
            }

            dictionary["/Visited"] = PdfCosNull.Null;

            PdfCosArray kids = dictionary[PdfNames.Kids] as PdfCosArray;
            if (kids == null)
            {
                PdfCosIndirectReference reference = dictionary[PdfNames.Kids] as PdfCosIndirectReference;
                if (reference != null)
                {
                    kids = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                }
            }
            
            // Parent is resolved so that InheritBox and InheritResources can walk upward through
            // dictionaries.
            PdfCosIndirectReference parent = dictionary[PdfNames.Parent] as PdfCosIndirectReference;
            if (parent != null)
            {
                dictionary[PdfNames.Parent] = this.ResolveReference(parent, this.securityHandler);
            }

            // A node with Kids is an intermediate node; a node without them is a leaf page, whose
            // position in the walk becomes its page index.
            if (kids != null)
            {
                for (int i = 0; i < kids.Length; i++)
                {
                    PdfCosDictionary kid = kids[i] as PdfCosDictionary;
                    if (kid == null)
                    {
                        PdfCosIndirectReference reference = kids[i] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            kid = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                        }
                    }

                    if (kid != null)
                    {
                        kids[i] = kid;
                        this.CollectPageNodes(kid as PdfCosDictionaryContainer);
                    }
                    else
                    {
                        // A kid that cannot be resolved to a dictionary is removed. Stepping i
                        // back keeps the loop on the element that moved into its place.
                        kids.RemoveAt(i);
                        i--;

                        // recursively update count
                        PdfCosDictionary container = dictionary;
                        PdfCosDictionary parentCandidate = dictionary;
                        while (container != null)
                        {
                            int count = container.GetKeyValueAsInteger(PdfNames.Count, 0);
                            if (count != 0)
                            {
                                count--;
                                container[PdfNames.Count] = new PdfCosNumber(count);
                            }

                            parentCandidate = container[PdfNames.Parent] as PdfCosDictionary;
                            if (parentCandidate == null)
                            {
                                PdfCosIndirectReference parentReference = container[PdfNames.Parent] as PdfCosIndirectReference;
                                if (parentReference != null)
                                {
                                    parentCandidate = this.ResolveReference(parentReference, this.securityHandler) as PdfCosDictionary;
                                }
                            }

                            container = parentCandidate;
                        }
                    }
                }

                kids.IsDirty = false;
            }
            else
            {
                // pageNodes and pageNodeNumbers grow together, so GetPageIndex returns the same
                // index that FindPage uses.
                this.pageNodes.Add(dictionary);
                this.pageNodeNumbers.Add((dictionary as PdfCosDictionaryContainer).OriginalObjectNumber);
            }

            dictionary.RemoveKey("/Visited");

            dictionary.IsDirty = false;
        }

        /// <summary>
        /// Fixes pages kids structure.
        /// </summary>
        internal void FixPageKids()
        {
            // Expects /Pages to be a resolved dictionary already; LoadPages puts one there.
            PdfCosDictionary pages = this.catalog[PdfNames.Pages] as PdfCosDictionary;
            this.FixPageKids(pages);
        }

        private void FixPageKids(PdfCosDictionary dictionary)
        {
            if (dictionary["/Visited"] != null)
            {
                return;
            }

            dictionary["/Visited"] = PdfCosNull.Null;

            PdfCosArray kids = dictionary[PdfNames.Kids] as PdfCosArray;
            if (kids == null)
            {
                PdfCosIndirectReference reference = dictionary[PdfNames.Kids] as PdfCosIndirectReference;
                if (reference != null)
                {
                    kids = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                }
            }

            if (kids != null)
            {
                for (int i = 0; i < kids.Length; i++)
                {
                    PdfCosDictionary kid = kids[i] as PdfCosDictionary;
                    if (kid == null)
                    {
                        PdfCosIndirectReference reference = kids[i] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            kid = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                        }
                    }

                    if (kid != null)
                    {
                        kids[i] = kid;
                        // Each resolved child subtree is collected with CollectPageNodes, which
                        // also removes kids it cannot resolve.
                        this.CollectPageNodes(kid as PdfCosDictionaryContainer);
                    }
                }

                kids.IsDirty = false;
            }
            else
            {
                // A root without Kids counts as the only page.
                this.pageNodeNumbers.Add((dictionary as PdfCosDictionaryContainer).OriginalObjectNumber);
            }

            dictionary.RemoveKey("/Visited");

            dictionary.IsDirty = false;
        }

        /// <summary>
        /// Decrypts all streams and strings
        /// </summary>
        internal void DecryptAll()
        {
            for (int i = 0; i < this.objects.Length; i++)
            {
                // Each cached entry is skipped. Anything else is parsed now, so this pass works
                // through all uncached objects with the current security handler.
                if (this.objects[i] != null && this.objects[i].ObjectEncryptionKey == null)
                {
                    switch (this.objects[i].BuildAction)
                    {
                        case 'n':
                            this.stream.Seek(this.objects[i].ObjectNumber, SeekOrigin.Begin);
                            this.objects[i].ObjectEncryptionKey = this.parser.ParseObject(this.buffer);
                            PdfCosStream stream = this.objects[i].ObjectEncryptionKey as PdfCosStream;
                            if (stream != null && stream.StreamOffset > 0 && stream.InternalStream == null)
                            {
                                PdfCosIndirectReference lengthReference = stream[PdfNames.Length] as PdfCosIndirectReference;
                                if (lengthReference != null)
                                {
                                    PdfCosNumber streamLength = this.ResolveReference(lengthReference, this.securityHandler) as PdfCosNumber;

                                    // When /Length does not resolve to a number, the length is
                                    // guessed as Width times Height times 3. For a 100 by 50 image
                                    // this gives 15000 bytes.
                                    if (streamLength == null)
                                    {
                                        int width = stream.GetKeyValueAsInteger(PdfNames.Width, 0);
                                        int height = stream.GetKeyValueAsInteger(PdfNames.Height, 0);
                                        streamLength = new PdfCosNumber(width * height * 3);
                                    }

                                    if (streamLength != null)
                                    {
                                        this.stream.Seek(stream.StreamOffset, SeekOrigin.Begin);
                                        stream.InternalStream = this.parser.LoadStream((int)streamLength.Value, (int)stream.ParsedObjectNumber, (int)stream.GenerationNumber, this.securityHandler, this.buffer);
                                    }
                                }
                            }

                            break;
                        case 'o':
                            PdfCosIndirectReference reference = new PdfCosIndirectReference((int)this.objects[i].ObjectNumber, 0);
                            PdfCosStream objectStream = this.ResolveReference(reference, this.securityHandler) as PdfCosStream;
                            // LoadObjectStream fills every 'o' entry that points into that stream,
                            // so later entries from the same stream find their cache set and are
                            // skipped.
                            this.LoadObjectStream(objectStream, i);

                            break;
                        case 'f':
                            this.objects[i].ObjectEncryptionKey = PdfCosNull.Null;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Looks for the named entry in the catalog first and then in the Names dictionary. The
        /// resolved value is written back into whichever of the two held it.
        /// </summary>
        internal void ResolveCatalogEntry(string name)
        {
            PdfCosDictionary container = this.catalog;
            PdfCosObject destination = container[name];
            if (destination == null)
            {
                PdfCosDictionary names = this.catalog[PdfNames.Names] as PdfCosDictionary;
                if (names == null)
                {
                    PdfCosIndirectReference reference = this.catalog[PdfNames.Names] as PdfCosIndirectReference;
                    if (reference != null)
                    {
                        names = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                        if (names != null)
                        {
                            // Storing the resolved Names dictionary in the catalog saves later
                            // lookups from resolving it again.
                            this.catalog[PdfNames.Names] = names;
                        }
                    }
                }

                if (names != null)
                {
                    container = names;
                    destination = container[name];
                }
            }

            if (destination != null && destination.Type == PdfCosObjectType.IndirectReference)
            {
                destination = this.ResolveReference(destination as PdfCosIndirectReference, this.securityHandler);
            }

            if (destination != null)
            {
                container[name] = destination;

                if (destination.Type == PdfCosObjectType.Cos || destination.Type == PdfCosObjectType.Dictionary || destination.Type == PdfCosObjectType.Array)
                {
                    // Only containers are walked, with detachObjects false, so resolved objects
                    // keep their object numbers.
                    this.ResolveReferences(destination, false);
                }
            }
        }

        /// <summary>
        /// Loads outlines.
        /// </summary>
        internal PdfCosDictionary LoadOutlines()
        {
            // The page tree is numbered first, so outline entries that point at pages meet an
            // already walked tree.
            this.NumberPageTree(this.catalog[PdfNames.Pages] as PdfCosDictionary);

            PdfCosDictionary outlines = this.catalog[PdfNames.Outlines] as PdfCosDictionary;
            if (outlines == null)
            {
                PdfCosIndirectReference reference = this.catalog[PdfNames.Outlines] as PdfCosIndirectReference;
                if (reference != null)
                {
                    outlines = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                }
            }

            if (outlines != null)
            {
                // With detachObjects true, every indirect container reached through the outlines
                // gets object number 0 and is marked dirty. Page and Pages objects stay
                // references.
                this.ResolveReferences(outlines, true);
            }

            return outlines;
        }

        /// <summary>
        /// Loades JavaScript collection.
        /// </summary>
        internal void LoadJavaScript()
        {
            // Steps to resolve Names are repeated here and in LoadEmbeddedFiles and
            // LoadDestinations, so any one of them can run first.
            PdfCosDictionary names = this.catalog[PdfNames.Names] as PdfCosDictionary;
            if (names == null)
            {
                PdfCosIndirectReference reference = this.catalog[PdfNames.Names] as PdfCosIndirectReference;
                if (reference != null)
                {
                    names = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                    if (names != null)
                    {
                        this.catalog[PdfNames.Names] = names;
                    }
                }
            }

            if (names != null)
            {
                PdfCosDictionary javaScript = names[PdfNames.JavaScript] as PdfCosDictionary;
                if (javaScript == null)
                {
                    PdfCosIndirectReference reference = names[PdfNames.JavaScript] as PdfCosIndirectReference;
                    if (reference != null)
                    {
                        javaScript = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                    }
                }

                if (javaScript != null)
                {
                    names[PdfNames.JavaScript] = javaScript;
                    // The JavaScript name tree is resolved deeply and detached like the outlines.
                    this.ResolveReferences(javaScript, true);
                }
            }
        }

        /// <summary>
        /// Loads embedded files collection.
        /// </summary>
        internal void LoadEmbeddedFiles()
        {
            PdfCosDictionary names = this.catalog[PdfNames.Names] as PdfCosDictionary;
            if (names == null)
            {
                PdfCosIndirectReference reference = this.catalog[PdfNames.Names] as PdfCosIndirectReference;
                if (reference != null)
                {
                    names = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                    if (names != null)
                    {
                        this.catalog[PdfNames.Names] = names;
                    }
                }
            }

            if (names != null)
            {
                PdfCosDictionary embeddedFiles = names[PdfNames.EmbeddedFiles] as PdfCosDictionary;
                if (embeddedFiles == null)
                {
                    PdfCosIndirectReference reference = names[PdfNames.EmbeddedFiles] as PdfCosIndirectReference;
                    if (reference != null)
                    {
                        embeddedFiles = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                    }
                }

                if (embeddedFiles != null)
                {
                    names[PdfNames.EmbeddedFiles] = embeddedFiles;
                    // Embedded file specifications and their streams are resolved the same way.
                    this.ResolveReferences(embeddedFiles, true);
                }
            }
        }

        /// <summary>
        /// Loads destinations.
        /// </summary>
        internal void LoadDestinations()
        {
            PdfCosDictionary names = this.catalog[PdfNames.Names] as PdfCosDictionary;
            if (names == null)
            {
                PdfCosIndirectReference reference = this.catalog[PdfNames.Names] as PdfCosIndirectReference;
                if (reference != null)
                {
                    names = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                    if (names != null)
                    {
                        this.catalog[PdfNames.Names] = names;
                    }
                }
            }

            if (names != null)
            {
                PdfCosDictionary dests = names[PdfNames.Dests] as PdfCosDictionary;
                if (dests == null)
                {
                    PdfCosIndirectReference reference = names[PdfNames.Dests] as PdfCosIndirectReference;
                    if (reference != null)
                    {
                        dests = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                    }
                }

                if (dests != null)
                {
                    names[PdfNames.Dests] = dests;
                    // The Dests name tree is resolved and detached. References to page objects
                    // remain references.
                    this.ResolveReferences(dests, true);
                }
            }
        }

        /// <summary>
        /// Yeilds a page dictionary.
        /// </summary>
        internal PdfCosDictionary ResolvePage(int pageNumber, bool includeAnnotations, bool includeInheritedResources)
        {
            if (pageNumber < 0 || pageNumber >= this.pageCount)
            {
                throw new ArgumentOutOfRangeException("pageNumber");
            }

            PdfCosDictionary pageDictionary = this.FindPage(pageNumber);

            // The keys are copied first because entries are replaced inside the loop; continue
            // skips to the next key.
            string[] keys = pageDictionary.Keys;
            foreach (string key in keys)
            {
                switch (key)
                {
                    case "/Annots":
                        if (!includeAnnotations)
                        {
                            continue;
                        }

                        // Only runs when annotations are wanted; without them the /Annots value is
                        // left as read.
                        this.ResolveReferences(pageDictionary[PdfNames.Annots], false);
                        break;
                    case "/Contents":
                        if (!includeInheritedResources)
                        {
                            continue;
                        }

                        PdfCosObject contentsObject = pageDictionary[PdfNames.Contents];
                        if (contentsObject.Type != PdfCosObjectType.IndirectReference)
                        {
                            continue;
                        }

                        PdfCosIndirectReference contentsReference = contentsObject as PdfCosIndirectReference;
                        long contentsObjectNumber = contentsReference.RefValue;

                        contentsObject = this.ResolveReference(contentsReference, this.securityHandler);
                        // Only a contents reference that resolves to a Cos-typed object is
                        // handled. Its cache is cleared so a later resolve parses it again, and
                        // the page then points to it through a one-element array.
                        if (contentsObject.Type != PdfCosObjectType.Cos)
                        {
                            continue;
                        }

                        this.objects[contentsObjectNumber].ObjectEncryptionKey = null;

                        PdfCosArray contentArray = new PdfCosArray();
                        contentArray.Add(contentsReference);
                        pageDictionary[PdfNames.Contents] = contentArray;

                        break;
                    case "/Resources":
                        PdfCosObject resourceObject = pageDictionary[PdfNames.Resources];
                        if (resourceObject.Type == PdfCosObjectType.IndirectReference)
                        {
                            resourceObject = this.ResolveReference(resourceObject as PdfCosIndirectReference, this.securityHandler);
                        }

                        if (resourceObject == null)
                        {
                            continue;
                        }

                        // The resource dictionary is stored directly on the page. Only its six
                        // category entries are resolved one level deep; the individual fonts,
                        // images and other resources stay as read.
                        pageDictionary[PdfNames.Resources] = resourceObject;

                        PdfCosDictionary resourceDictionary = resourceObject as PdfCosDictionary;
                        PdfCosIndirectReference resourceReference = resourceDictionary[PdfNames.Font] as PdfCosIndirectReference;
                        if (resourceReference != null)
                        {
                            resourceDictionary[PdfNames.Font] = this.ResolveReference(resourceReference, this.securityHandler);
                        }

                        resourceReference = resourceDictionary[PdfNames.XObject] as PdfCosIndirectReference;
                        if (resourceReference != null)
                        {
                            resourceDictionary[PdfNames.XObject] = this.ResolveReference(resourceReference, this.securityHandler);
                        }

                        resourceReference = resourceDictionary[PdfNames.ColorSpace] as PdfCosIndirectReference;
                        if (resourceReference != null)
                        {
                            resourceDictionary[PdfNames.ColorSpace] = this.ResolveReference(resourceReference, this.securityHandler);
                        }

                        resourceReference = resourceDictionary[PdfNames.Pattern] as PdfCosIndirectReference;
                        if (resourceReference != null)
                        {
                            resourceDictionary[PdfNames.Pattern] = this.ResolveReference(resourceReference, this.securityHandler);
                        }

                        resourceReference = resourceDictionary[PdfNames.Shading] as PdfCosIndirectReference;
                        if (resourceReference != null)
                        {
                            resourceDictionary[PdfNames.Shading] = this.ResolveReference(resourceReference, this.securityHandler);
                        }

                        resourceReference = resourceDictionary[PdfNames.Properties] as PdfCosIndirectReference;
                        if (resourceReference != null)
                        {
                            resourceDictionary[PdfNames.Properties] = this.ResolveReference(resourceReference, this.securityHandler);
                        }

                        resourceDictionary.IsDirty = false;
                        break;
                    default:
                        // Every other key gets one level of resolution; nested references inside
                        // the value remain.
                        PdfCosObject valueObject = pageDictionary[key];
                        if (valueObject.Type == PdfCosObjectType.IndirectReference)
                        {
                            valueObject = this.ResolveReference(valueObject as PdfCosIndirectReference, this.securityHandler);
                            pageDictionary[key] = valueObject;
                        }

                        break;
                }
            }

            pageDictionary.IsDirty = false;

            return pageDictionary;
        }

        /// <summary>
        /// Yeilds a page dictionary.
        /// </summary>
        internal PdfCosDictionary GetPageDictionary(int pageNumber, bool includeAnnotations, bool includeInheritedResources)
        {
            if (pageNumber < 0 || pageNumber >= this.pageCount)
            {
                throw new ArgumentOutOfRangeException("pageNumber");
            }

            // When annotations are wanted without inherited resources, the objects array is
            // swapped for copied entries. Entry-level writes during the call land on the copies,
            // and the saved array is put back at the end.
            CrossReferenceEntry[] objectMap = this.objects;
            if (includeAnnotations && !includeInheritedResources)
            {
                this.objects = new CrossReferenceEntry[objectMap.Length];
                for (int i = 0; i < this.objects.Length; i++)
                {
                    if (objectMap[i] != null)
                    {
                        this.objects[i] = new CrossReferenceEntry(objectMap[i]);
                    }
                }
            }

            PdfCosDictionary pageDictionary = this.FindPage(pageNumber);
            // Resources are inherited onto the page before copying, so the copy already carries
            // them.
            this.InheritResources(pageDictionary);

            if (includeAnnotations)
            {
                long number = (pageDictionary as PdfCosDictionaryContainer).OriginalObjectNumber;
                // The page is replaced by the result of PageDictionaryCopier.ShowTemplate. Its
                // original object number is put back so the result can still be matched to the
                // page, and the copy is then resolved and detached.
                pageDictionary = PageDictionaryCopier.ShowTemplate(pageDictionary);

                (pageDictionary as PdfCosDictionaryContainer).OriginalObjectNumber = number;
                this.ResolveReferences(pageDictionary, true);
            }

            // The five page boxes are filled from ancestors for any the page lacks.
            this.InheritBox(pageDictionary, PdfNames.MediaBox);
            this.InheritBox(pageDictionary, PdfNames.CropBox);
            this.InheritBox(pageDictionary, PdfNames.TrimBox);
            this.InheritBox(pageDictionary, PdfNames.BleedBox);
            this.InheritBox(pageDictionary, PdfNames.ArtBox);

            this.objects = objectMap;

            return pageDictionary;
        }

        /// <summary>
        /// Only one of the two loops below can run for a page. The first applies when Parent is an
        /// indirect reference, the second when Parent is already a dictionary. The first loop looks
        /// only at parents already cached in the objects array and never parses.
        /// </summary>
        private void InheritBox(PdfCosDictionary pageDictionary, PdfCosName boxName)
        {
            // Find appropriate *Box if page doesn't have itself
            // We have to iterate over whole tree branch - page is leaf
            if (pageDictionary[boxName] == null)
            {
                PdfCosArray boxArray = null;
                if (pageDictionary[PdfNames.Parent] != null)
                {
                    // First check current parent - it's a dummy check if parent node was created recently
                    // but it can prevent a long rash iterate of tree branch
                    PdfCosIndirectReference parentRef = pageDictionary[PdfNames.Parent] as PdfCosIndirectReference;
                    while (parentRef != null)
                    {
                        // In the reference walk a parent's box counts only if it is stored
                        // directly as an array.
                        CrossReferenceEntry map = this.objects[parentRef.RefValue];

                        if (map == null)
                        {
                            break;
                        }

                        PdfCosDictionary parent = map.ObjectEncryptionKey as PdfCosDictionary;
                        if (parent == null)
                        {
                            break;
                        }

                        boxArray = parent[boxName] as PdfCosArray;
                        if (boxArray != null)
                        {
                            break;
                        }

                        parentRef = parent[PdfNames.Parent] as PdfCosIndirectReference;
                    }

                    // Now we have to iterate over parent node tree
                    PdfCosDictionary parentDict = pageDictionary[PdfNames.Parent] as PdfCosDictionary;
                    while (parentDict != null)
                    {
                        boxArray = parentDict[boxName] as PdfCosArray;
                        if (boxArray == null)
                        {
                            PdfCosIndirectReference boxRef = parentDict[boxName] as PdfCosIndirectReference;
                            if (boxRef != null)
                            {
                                // In the dictionary walk an indirect box is resolved and cached on
                                // its entry. A missing entry stops the search with nothing
                                // inherited.
                                CrossReferenceEntry map = this.objects[boxRef.RefValue];
                                if (map == null)
                                {
                                    // Not so good, stop and return null
                                    break;
                                }

                                if (map.ObjectEncryptionKey == null)
                                {
                                    map.ObjectEncryptionKey = this.ResolveReference(boxRef, this.securityHandler) as PdfCosArray;
                                }

                                boxArray = map.ObjectEncryptionKey as PdfCosArray;
                            }
                        }

                        if (boxArray != null)
                        {
                            break;
                        }

                        // The walk climbs until a box is found or a Parent is no longer a
                        // dictionary; CollectPageNodes resolves Parent entries into dictionaries.
                        parentDict = parentDict[PdfNames.Parent] as PdfCosDictionary;
                    }
                }

                // Lets rock our page now
                if (boxArray != null)
                {
                    pageDictionary[boxName] = boxArray;
                }
            }
        }

        /// <summary>
        /// Uses the same two mutually exclusive walks as InheritBox, but for the Resources
        /// dictionary. The page keeps its own Resources if it has them.
        /// </summary>
        private void InheritResources(PdfCosDictionary pageDictionary)
        {
            // Same sh*t for resources
            if (pageDictionary[PdfNames.Resources] == null)
            {
                PdfCosDictionary resources = null;
                if (pageDictionary[PdfNames.Parent] != null)
                {
                    // First check current parent - it's a dummy check if parent node was created recently
                    // but it can prevent a long rash iterate of tree branch
                    PdfCosIndirectReference parentRef = pageDictionary[PdfNames.Parent] as PdfCosIndirectReference;
                    while (parentRef != null)
                    {
                        CrossReferenceEntry map = this.objects[parentRef.RefValue];

                        if (map == null)
                        {
                            break;
                        }

                        PdfCosDictionary parent = map.ObjectEncryptionKey as PdfCosDictionary;
                        if (parent == null)
                        {
                            break;
                        }

                        // As with boxes, the reference walk accepts only resource dictionaries
                        // stored directly in a cached parent.
                        resources = parent[PdfNames.Resources] as PdfCosDictionary;
                        if (resources != null)
                        {
                            break;
                        }

                        parentRef = parent[PdfNames.Parent] as PdfCosIndirectReference;
                    }

                    // Now we have to iterate over parent node tree
                    PdfCosDictionary parentDict = pageDictionary[PdfNames.Parent] as PdfCosDictionary;
                    while (parentDict != null)
                    {
                        resources = parentDict[PdfNames.Resources] as PdfCosDictionary;
                        if (resources == null)
                        {
                            PdfCosIndirectReference resourcesRef = parentDict[PdfNames.Resources] as PdfCosIndirectReference;
                            if (resourcesRef != null)
                            {
                                // Here an indirect Resources entry is resolved, but unlike
                                // InheritBox the result is not written back to the parent.
                                resources = this.ResolveReference(resourcesRef, this.securityHandler) as PdfCosDictionary;
                            }
                        }

                        if (resources != null)
                        {
                            break;
                        }

                        parentDict = parentDict[PdfNames.Parent] as PdfCosDictionary;
                    }
                }

                if (resources != null)
                {
                    // The page is given the same dictionary object as the ancestor, not a copy.
                    pageDictionary[PdfNames.Resources] = resources;
                }
            }
        }

        /// <summary>
        /// Yeilds a page dictionary without any inheritable attributes.
        /// </summary>
        internal PdfCosDictionary GetFlattenedPageDictionary(int pageNumber)
        {
            if (pageNumber < 0 || pageNumber >= this.pageCount)
            {
                throw new ArgumentOutOfRangeException("pageNumber");
            }

            // Boxes are inherited onto the page itself before its five entries are copied into a
            // new dictionary that has no Parent.
            PdfCosDictionary pageDictionary = this.FindPage(pageNumber);
            this.InheritBox(pageDictionary, PdfNames.MediaBox);
            this.InheritBox(pageDictionary, PdfNames.CropBox);

            PdfCosDictionary flattenProps = new PdfCosDictionary();

            flattenProps[PdfNames.MediaBox] = pageDictionary[PdfNames.MediaBox];
            flattenProps[PdfNames.CropBox] = pageDictionary[PdfNames.CropBox];
            flattenProps[PdfNames.Rotate] = pageDictionary[PdfNames.Rotate];
            flattenProps[PdfNames.Contents] = pageDictionary[PdfNames.Contents];

            flattenProps[PdfNames.Resources] = pageDictionary[PdfNames.Resources];

            // Resolves the copied entries deeply and detaches them, so the result no longer points
            // into the page tree through these values.
            this.ResolveReferences(flattenProps, true);

            this.InheritBox(flattenProps, PdfNames.MediaBox);
            this.InheritBox(flattenProps, PdfNames.CropBox);
            return flattenProps;
        }


        #region Class properties

        /// <summary>
        /// The main reader object.
        /// </summary>
        internal CosObjectParser Parser
        {
            get
            {
                return this.parser;
            }
        }

        internal PdfSecurityHandler SecurityHandler
        {
            get
            {
                return this.securityHandler;
            }
        }

        internal string Version
        {
            get
            {
                return this.versionString;
            }
        }

        internal long StartXrefPosition
        {
            get
            {
                return this.startxPosition;
            }
        }

        internal bool ProcessStub
        {
            get
            {
                // Returns the flag that ReadCrossReferenceStream sets once an xref stream has been
                // read.
                return this.knownStream;
            }
        }

        internal PdfCatalog Catalog
        {
            get
            {
                return this.catalog;
            }
        }

        internal PdfCosDictionary OptionalContentProperties
        {
            get
            {
                return this.optionalContentProperties;
            }
        }

        internal PdfCosDictionaryContainer DocumentInformation
        {
            get
            {
                return this.documentInformation;
            }
        }

        internal CrossReferenceEntry[] Objects
        {
            get
            {
                // This is the live array, so changes a caller makes to its entries affect later
                // resolution.
                return this.objects;
            }
        }

        internal List<PdfCosObject> PageNodes
        {
            get
            {
                return this.pageNodes;
            }
        }
        #endregion
    }
}
