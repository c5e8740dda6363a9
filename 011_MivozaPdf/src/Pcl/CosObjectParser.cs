using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Security;
using System;
using System.Collections.Generic;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Turns tokens from the shared PdfTokenizer into COS objects. The parse methods return null
    /// on the first malformed or truncated token and never throw for bad syntax. They share one
    /// token buffer, so each token's bytes are valid only until the next NextToken call.
    /// </summary>
    internal class CosObjectParser
    {
        private PdfStream m_stream;

        private PdfTokenizer m_tokenizer;

        private PdfSecurityHandler m_securityHandler;

        /// <summary>
        /// Starts with a PdfNoSecurityHandler handler. Callers assign SecurityHandler before parsing encrypted
        /// objects, because strings and streams are passed through whichever handler is current
        /// when they are read.
        /// </summary>
        internal CosObjectParser(PdfStream stream)
        {
            m_stream = stream;
            m_tokenizer = new PdfTokenizer(stream);
            m_securityHandler = new PdfNoSecurityHandler();
        }

        internal PdfStream Stream
        {
            get
            {
                return m_stream;
            }
        }

        internal PdfTokenizer Tokenizer
        {
            get
            {
                return m_tokenizer;
            }
        }

        internal PdfSecurityHandler SecurityHandler
        {
            get
            {
                return m_securityHandler;
            }

            set
            {
                m_securityHandler = value;
            }
        }

        /// <summary>
        /// tokenReference and tokenTimestamp are the enclosing object's number and generation. They
        /// are passed unchanged to nested arrays and dictionaries so every string inside is
        /// decrypted with the owning object's key.
        /// </summary>
        internal PdfCosArray ParseArray(byte[] token, long tokenReference, int tokenTimestamp)
        {
            // Up to two logID tokens are held back here instead of being added at once. "a b"
            // followed by optionsMap must become one reference, not two numbers.
            int integerPart = 0;
            int fractionPart = 0;
            int numberCount = 0;
            PdfTokenType cosSourceType;
            int tokenLength;

            PdfCosArray array = new PdfCosArray();

            while (true)
            {
                tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                if (tokenLength < 0)
                {
                    return null;
                }

                switch (cosSourceType)
                {
                    case PdfTokenType.logID:
                        // ok
                        break;
                    case PdfTokenType.optionsMap:
                        // ok
                        break;
                    // Any other token means the held numbers were plain values. They are flushed
                    // in their original order before this token is handled, so an array such as "1
                    // 2 /N" keeps 1, 2 and the name in sequence.
                    default:
                        if (numberCount > 0)
                        {
                            array.Add(new PdfCosNumber(integerPart));
                        }

                        if (numberCount > 1)
                        {
                            array.Add(new PdfCosNumber(fractionPart));
                        }

                        numberCount = 0;
                        break;
                }

                // A third logID while two are held means the first cannot be part of a reference.
                // It is emitted and the second slides into the first slot. For "1 2 3 0 R" this
                // adds 1, then 2, then the reference built from 3 and 0.
                if (cosSourceType == PdfTokenType.logID && numberCount == 2)
                {
                    array.Add(new PdfCosNumber(integerPart));
                    integerPart = fractionPart;
                    numberCount--;
                }

                PdfCosArray parsedArray;
                PdfCosDictionary dict;
                byte[] stringValue;
                PdfCosString parsedString;
                switch (cosSourceType)
                {
                    case PdfTokenType.logToken:
                    case PdfTokenType.keywordsCount:
                    case PdfTokenType.valuesHandle:
                    case PdfTokenType.userDataEnabled:
                    case PdfTokenType.pathDisposed:
                    case PdfTokenType.messageCollection:
                        return null;
                    // The flush in the first switch has already run for this token, so held
                    // numbers are not lost when the array closes.
                    case PdfTokenType.cancelCache:
                        array.IsDirty = false;
                        return array;
                    case PdfTokenType.logID:
                        if (numberCount == 0)
                        {
                            integerPart = (int)PdfStringHelper.ParseNumber(token, 0, tokenLength);
                        }

                        if (numberCount == 1)
                        {
                            fractionPart = (int)PdfStringHelper.ParseNumber(token, 0, tokenLength);
                        }

                        numberCount++;
                        break;
                    case PdfTokenType.optionsMap:
                        // A reference marker is accepted only right after exactly two held
                        // integers. Otherwise the whole array fails.
                        if (numberCount != 2)
                        {
                            return null;
                        }

                        array.Add(new PdfCosIndirectReference(integerPart, fractionPart));
                        numberCount = 0;
                        break;
                    case PdfTokenType.childKeywords:
                        // Recursion has no depth limit, so nesting depth follows the input.
                        parsedArray = ParseArray(token, tokenReference, tokenTimestamp);
                        if (parsedArray == null)
                        {
                            return null;
                        }

                        array.Add(parsedArray);
                        break;
                    case PdfTokenType.nextOutput:
                        dict = ParseDictionary(token, tokenReference, tokenTimestamp);
                        if (dict == null)
                        {
                            return null;
                        }

                        array.Add(dict);
                        break;
                    case PdfTokenType.rootNames:
                        array.Add(PdfNames.GetMatchingName("/" + PdfDocEncoding.Instance.GetString(token, 0, tokenLength)));
                        break;
                    case PdfTokenType.childWindow:
                        array.Add(new PdfCosNumber(PdfStringHelper.ParseNumber(token, 0, tokenLength)));
                        break;
                    case PdfTokenType.wrapperToken:
                        stringValue = new byte[tokenLength];
                        Array.Copy(token, stringValue, tokenLength);
                        // The object number is narrowed to int for the handler. If decryption
                        // returns null, an empty string is stored so the array keeps its element
                        // count.
                        stringValue = m_securityHandler.Decrypt(stringValue, (int)tokenReference, tokenTimestamp);
                        if (stringValue == null)
                        {
                            stringValue = new byte[0];
                        }

                        parsedString = new PdfCosString(PdfStringHelper.DecodeTextString(stringValue, 0, stringValue.Length));
                        // The decoded bytes are kept as BinaryValue alongside the text, so binary
                        // strings can still be read byte for byte.
                        parsedString.BinaryValue = stringValue;
                        array.Add(parsedString);
                        break;
                    case PdfTokenType.fontInitialized:
                        array.Add(new PdfCosBoolean(true));
                        break;
                    case PdfTokenType.currentHandler:
                        array.Add(new PdfCosBoolean(false));
                        break;
                    case PdfTokenType.activeValues:
                        array.Add(PdfCosNull.Null);
                        break;
                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// Returns null when ParseEntries fails. A malformed dictionary therefore shows up as a
        /// null result, not as a null entry map.
        /// </summary>
        internal PdfCosDictionary ParseDictionary(byte[] token, long tokenStartRef, int tokenTimestamp)
        {
            var entries = ParseEntries(token, tokenStartRef, tokenTimestamp);
            if (entries == null)
            {
                return null;
            }

            return new PdfCosDictionary(entries);
        }

        /// <summary>
        /// Returns null on any syntax error. Repeated keys overwrite earlier ones, so the last
        /// value wins.
        /// </summary>
        internal Dictionary<PdfCosName, PdfCosObject> ParseEntries(byte[] token, long tokenStartRef, int tokenTimestamp)
        {
            string keyString = null;
            PdfCosObject cosObject;
            int tokenLength;
            long tokenReference, tokenRevisionStamp;
            bool readNextToken = true;
            
            PdfTokenType cosSourceType;
            Dictionary<PdfCosName, PdfCosObject> dictionaryEntries = new Dictionary<PdfCosName, PdfCosObject>();
            while (true)
            {
                tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                if (tokenLength < 0)
                {
                    return null;
                }

                // readNextToken lets a token already read as lookahead after a number be processed
                // again as the next key or terminator, without calling NextToken again.
                readNextToken = true;
                while (readNextToken)
                {
                    readNextToken = false;

                    // check if we have closed dictionary
                    if (cosSourceType == PdfTokenType.userDataEnabled)
                    {
                        return dictionaryEntries;
                    }

                    // inline image dictionary ends at the ID operator
                    if (cosSourceType == PdfTokenType.childTimer && tokenLength == 2 && token[0] == 'I' && token[1] == 'D')
                    {
                        return dictionaryEntries;
                    }

                    // by spec key must be name
                    if (cosSourceType != PdfTokenType.rootNames)
                    {
                        return null;
                    }

                    // The key is taken without the leading slash. The slash is added back when the
                    // PdfCosName is looked up.
                    keyString = PdfDocEncoding.Instance.GetString(token, 0, tokenLength);

                    tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                    if (tokenLength < 0)
                    {
                        return null;
                    }

                    switch (cosSourceType)
                    {
                        case PdfTokenType.childKeywords:
                            // Nested values use the enclosing object's number and generation for
                            // decryption, like ParseArray.
                            cosObject = ParseArray(token, tokenStartRef, tokenTimestamp);
                            if (cosObject == null)
                            {
                                return null;
                            }

                            break;
                        case PdfTokenType.nextOutput:
                            cosObject = ParseDictionary(token, tokenStartRef, tokenTimestamp);
                            if (cosObject == null)
                            {
                                return null;
                            }

                            break;
                        case PdfTokenType.rootNames:
                            cosObject = PdfNames.GetMatchingName("/" + PdfDocEncoding.Instance.GetString(token, 0, tokenLength));
                            break;
                        case PdfTokenType.childWindow:
                            cosObject = new PdfCosNumber(PdfStringHelper.ParseNumber(token, 0, tokenLength));
                            break;
                        case PdfTokenType.wrapperToken:
                            byte[] decryptedString = new byte[tokenLength];
                            Array.Copy(token, decryptedString, tokenLength);
                            // A failed decryption leaves an empty string, not an error, so the key
                            // is still present.
                            decryptedString = m_securityHandler.Decrypt(decryptedString, (int)tokenStartRef, tokenTimestamp);
                            if (decryptedString != null)
                            {
                                cosObject = new PdfCosString(PdfStringHelper.DecodeTextString(decryptedString, 0, decryptedString.Length));
                                (cosObject as PdfCosString).BinaryValue = decryptedString;
                            }
                            else
                            {
                                cosObject = new PdfCosString();
                            }

                            break;
                        case PdfTokenType.fontInitialized:
                            cosObject = new PdfCosBoolean(true);
                            break;
                        case PdfTokenType.currentHandler:
                            cosObject = new PdfCosBoolean(false);
                            break;
                        case PdfTokenType.activeValues:
                            cosObject = PdfCosNull.Null;
                            break;
                        case PdfTokenType.logID:
                            // A number value needs up to two more tokens to tell a plain number
                            // from an "n g R" reference. This lookahead is why the retry loop
                            // exists.
                            tokenReference = (long)PdfStringHelper.ParseNumber(token, 0, tokenLength);

                            // get next token for potential reference detection
                            tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                            if (tokenLength < 0)
                            {
                                return null;
                            }

                            // Only a closing token, a new name key, or ID can follow a plain
                            // number here. The number is stored now, and the loop reprocesses the
                            // token it just read. continue skips the key reset below, but the next
                            // pass overwrites keyString anyway.
                            if (cosSourceType == PdfTokenType.userDataEnabled || cosSourceType == PdfTokenType.rootNames ||
                                (cosSourceType == PdfTokenType.childTimer && tokenLength == 2 && token[0] == 'I' && token[1] == 'D'))
                            {
                                dictionaryEntries[PdfNames.GetMatchingName("/" + keyString)] = new PdfCosNumber(tokenReference);
                                readNextToken = true;
                                continue;
                            }

                            if (cosSourceType == PdfTokenType.logID)
                            {
                                tokenRevisionStamp = (long)PdfStringHelper.ParseNumber(token, 0, tokenLength);

                                tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                                if (tokenLength < 0)
                                {
                                    return null;
                                }

                                if (cosSourceType == PdfTokenType.optionsMap)
                                {
                                    cosObject = new PdfCosIndirectReference((int)tokenReference, (int)tokenRevisionStamp);
                                    break;
                                }
                            }

                            // Two numbers not followed by a reference marker, or a number followed
                            // by anything else, is treated as malformed.
                            return null;
                        default:
                            return null;
                    }

                    // Entries with an empty key are parsed but dropped, so the value is consumed
                    // without being stored.
                    if (keyString != null && keyString.Length > 0)
                    {
                        var name = PdfNames.GetMatchingName("/" + keyString);
                        dictionaryEntries[name] = cosObject;
                    }

                    keyString = null;
                    cosObject = null;
                }
            }
        }

        /// <summary>
        /// Parses a single value that has no "n g" header. Unlike ParseObject, strings here are not
        /// decrypted, and a logID token is always a plain number, because no reference lookahead is
        /// done.
        /// </summary>
        internal PdfCosObject ParseObjectRef(byte[] token, int objectNumber)
        {
            PdfCosObject cosObject = null;
            Dictionary<PdfCosName, PdfCosObject> entries;
            PdfCosDictionaryContainer container;

            PdfTokenType cosSourceType;
            int tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
            if (tokenLength < 0)
            {
                return null;
            }

            switch (cosSourceType)
            {
                case PdfTokenType.childKeywords:
                    cosObject = ParseArray(token, 0, 0);
                    if (cosObject == null)
                    {
                        return null;
                    }

                    break;
                case PdfTokenType.nextOutput:
                    entries = ParseEntries(token, 0, 0);
                    if (entries == null)
                    {
                        return null;
                    }

                    // The dictionary is tagged with objectNumber, so later code can map it back to
                    // the object it came from.
                    container = new PdfCosDictionaryContainer(entries);
                    container.ParsedObjectNumber = objectNumber;
                    container.OriginalObjectNumber = objectNumber;
                    cosObject = container;
                    break;
                case PdfTokenType.rootNames:
                    cosObject = PdfNames.GetMatchingName("/" + PdfDocEncoding.Instance.GetString(token, 0, tokenLength));
                    break;
                case PdfTokenType.logID:
                case PdfTokenType.childWindow:
                    cosObject = new PdfCosNumber(PdfStringHelper.ParseNumber(token, 0, tokenLength));
                    break;
                case PdfTokenType.wrapperToken:
                    cosObject = new PdfCosString(PdfStringHelper.DecodeTextString(token, 0, tokenLength));
                    break;
                case PdfTokenType.fontInitialized:
                    cosObject = new PdfCosBoolean(true);
                    break;
                case PdfTokenType.currentHandler:
                    cosObject = new PdfCosBoolean(false);
                    break;
                case PdfTokenType.activeValues:
                    // A fresh PdfCosNull is created here, while the other parse paths reuse
                    // PdfCosNull.JoinDirectory.
                    cosObject = new PdfCosNull();
                    break;
                default:
                    return null;
            }

            return cosObject;
        }

        /// <summary>
        /// Reads a whole "n g &lt;keywordsCount&gt; value …" object. A dictionary followed by
        /// activeQuery gets its stream data attached. Dictionaries are returned as containers that
        /// carry the object number and generation.
        /// </summary>
        internal PdfCosObject ParseObject(byte[] token)
        {
            bool objectResolved = false;
            PdfCosObject cosObject = null;
            long tokenReference = 0;
            int tokenRevisionStamp = 0;
            long tokenStreamPosition = 0;
            PdfBlockStream streamData = null;
            int numberValue, revisionValue;

            // every object starts with object number and generation
            PdfTokenType cosSourceType;
            int tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
            if (tokenLength < 0)
            {
                return null;
            }

            if (cosSourceType != PdfTokenType.logID)
            {
                return null;
            }

            // Cast to int first, so object numbers above int.MaxValue cannot be represented even
            // though tokenReference is a long.
            tokenReference = (int)PdfStringHelper.ParseNumber(token, 0, tokenLength);

            tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
            if (tokenLength < 0)
            {
                return null;
            }

            if (cosSourceType != PdfTokenType.logID)
            {
                return null;
            }

            tokenRevisionStamp = (int)PdfStringHelper.ParseNumber(token, 0, tokenLength);

            tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
            if (tokenLength < 0)
            {
                return null;
            }

            if (cosSourceType != PdfTokenType.keywordsCount)
            {
                return null;
            }

            tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
            if (tokenLength < 0)
            {
                return null;
            }

            switch (cosSourceType)
            {
                case PdfTokenType.childKeywords:
                    cosObject = ParseArray(token, tokenReference, tokenRevisionStamp);
                    if (cosObject == null)
                    {
                        return null;
                    }

                    break;
                case PdfTokenType.nextOutput:
                    cosObject = ParseDictionary(token, tokenReference, tokenRevisionStamp);
                    if (cosObject == null)
                    {
                        return null;
                    }

                    break;
                case PdfTokenType.rootNames:
                    cosObject = PdfNames.GetMatchingName("/" + PdfDocEncoding.Instance.GetString(token, 0, tokenLength));
                    break;
                case PdfTokenType.childWindow:
                    cosObject = new PdfCosNumber(PdfStringHelper.ParseNumber(token, 0, tokenLength));
                    break;
                case PdfTokenType.wrapperToken:
                    byte[] decryptedString = new byte[tokenLength];
                    Array.Copy(token, decryptedString, tokenLength);
                    // A failed decryption yields a null object, not an empty string as in
                    // ParseEntries.
                    decryptedString = m_securityHandler.Decrypt(decryptedString, (int)tokenReference, tokenRevisionStamp);
                    if (decryptedString != null)
                    {
                        cosObject = new PdfCosString(PdfStringHelper.DecodeTextString(decryptedString, 0, decryptedString.Length));
                    }
                    else
                    {
                        cosObject = PdfCosNull.Null;
                    }

                    break;
                case PdfTokenType.fontInitialized:
                    cosObject = new PdfCosBoolean(true);
                    break;
                case PdfTokenType.currentHandler:
                    cosObject = new PdfCosBoolean(false);
                    break;
                case PdfTokenType.activeValues:
                    cosObject = PdfCosNull.Null;
                    break;
                // A top-level number also needs lookahead. If the next token is activeQuery or
                // valuesHandle, it was a plain number. That token has already been read, so
                // objectResolved stops it from being read again below.
                case PdfTokenType.logID:
                    numberValue = (int)PdfStringHelper.ParseNumber(token, 0, tokenLength);
                    tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                    if (tokenLength < 0)
                    {
                        return null;
                    }

                    if (cosSourceType == PdfTokenType.activeQuery || cosSourceType == PdfTokenType.valuesHandle)
                    {
                        cosObject = new PdfCosNumber(numberValue);
                        objectResolved = true;
                    }
                    else
                    {
                        if (cosSourceType == PdfTokenType.logID)
                        {
                            revisionValue = (int)PdfStringHelper.ParseNumber(token, 0, tokenLength);
                            tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                            if (tokenLength < 0)
                            {
                                return null;
                            }

                            if (cosSourceType == PdfTokenType.optionsMap)
                            {
                                cosObject = new PdfCosIndirectReference(numberValue, revisionValue);
                                break;
                            }
                        }

                        return null;
                    }

                    break;
                // valuesHandle right after the header gives an empty object, which is treated as
                // null.
                case PdfTokenType.valuesHandle:
                    cosObject = PdfCosNull.Null;
                    objectResolved = true;
                    break;
                default:
                    return null;
            }
            
            if (!objectResolved)
            {
                tokenLength = m_tokenizer.NextToken(token, out cosSourceType);
                if (tokenLength < 0)
                {
                    return null;
                }
            }

            // cosSourceType now holds the token after the value, either read just above or kept
            // from the lookahead.
            switch (cosSourceType)
            {
                case PdfTokenType.activeQuery:
                    // Raw bytes are read straight from the stream, bypassing the tokenizer,
                    // because stream data starts at a byte offset and not at a token.
                    int firstAvailableByte = m_stream.ReadByte();
                    while (firstAvailableByte == ' ')
                    {
                        // read spaces
                        firstAvailableByte = m_stream.ReadByte();
                    }

                    // handle objects with CR+LF newline marker
                    if (firstAvailableByte == '\r')
                    {
                        firstAvailableByte = m_stream.Peek();
                        if (firstAvailableByte == '\n')
                        {
                            firstAvailableByte = m_stream.ReadByte();
                        }
                    }

                    tokenStreamPosition = m_stream.Position;
                    // When /Length is missing or not resolvable to a non-negative value, no data
                    // is loaded. The object still becomes a stream container with a recorded
                    // position, but InternalStream stays null.
                    int lenObject = (cosObject as PdfCosDictionary).GetKeyValueAsInteger("/Length", -1);
                    if (lenObject >= 0)
                    {
                        streamData = LoadStream(lenObject, (int)tokenReference, tokenRevisionStamp, m_securityHandler, token);
                    }

                    break;
                case PdfTokenType.valuesHandle:
                    tokenStreamPosition = 0;
                    break;
                default:
                    tokenStreamPosition = 0;
                    break;
            }

            if (cosObject.Type == PdfCosObjectType.Dictionary)
            {
                PdfCosDictionaryContainer newDict = null;
                // A position of 0 means no stream keyword was seen. A real stream cannot start at
                // offset 0 because the object header precedes it.
                if (tokenStreamPosition > 0)
                {
                    newDict = (cosObject as PdfCosDictionary).AsStream();
                    (newDict as PdfCosStream).InternalStream = streamData;
                    (newDict as PdfCosStream).StreamOffset = tokenStreamPosition;
                }
                else
                {
                    newDict = (cosObject as PdfCosDictionary).AsContainer();
                }

                newDict.ParsedObjectNumber = tokenReference;
                newDict.OriginalObjectNumber = tokenReference;
                newDict.GenerationNumber = tokenRevisionStamp;
                cosObject = newDict;
            }

            return cosObject;
        }

        /// <summary>
        /// token is reused as the read buffer and its contents are overwritten. Data is copied in
        /// chunks of at most token.Length bytes. Example: a length of 10000 with a 4096-byte buffer
        /// reads 4096, 4096 and then 1808 bytes.
        /// </summary>
        internal PdfBlockStream LoadStream(int streamLength, int streamNumber, int streamGeneration, PdfSecurityHandler securityHandler, byte[] token)
        {
            int bytesToRead = 0;
            int readCount = 0;
            PdfBlockStream blockStream = new PdfBlockStream();

            do
            {
                bytesToRead = token.Length < streamLength ? token.Length : streamLength;
                readCount = m_stream.Read(token, 0, bytesToRead);
                blockStream.Write(token, 0, readCount);
                streamLength -= readCount;
            }
            while (streamLength > 0 && bytesToRead == readCount);

            // Rewound so the security handler reads the encrypted bytes from the start.
            blockStream.Position = 0;

            // decrypt
            blockStream = (securityHandler.Decrypt(blockStream, streamNumber, streamGeneration) as PdfBlockStream);

            return blockStream;
        }
    }
}
