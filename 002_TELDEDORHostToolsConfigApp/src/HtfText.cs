/*
 * Converts one configuration parameter between a .NET value tree and HTF text, driven by a
 * Metadata description. Serialize hands the value to Element, which either writes a raw
 * '%'-wrapped form or passes it to ArrayElement, StructureElement or SimpleElement; these reach
 * StringElement, UIntElement, IntElement and EnumElement for leaf values. Deserialize first trims
 * CR/LF ends, removes '#' comments and backslash line continuations, checks the 'key =' head with
 * KeyID, then walks the same classes in the other direction. Values travel as KeyValuePair<string,
 * object> holding a boxed number, string, byte[], object[] of boxed pairs or a Dictionary keyed by
 * field name, and many failures are reported by putting an Exception in that slot. Indentation of
 * serialized continuation lines comes from one static counter shared by every instance, raised and
 * lowered in pairs by ComplexOpen and ComplexClose.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Globalization;

using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.Hyd.ConfigurationTools;


namespace TELDEDOR.HostTools.ConfigApp
{

    /*
     * declarations providing an abstract interface for serializing and
     * deserializing HTF configuration for a given parameter according to the HTF
     * specification.
     *
     * Example:
     *
     * <CODE>
     *      htf = new HtfText(psMetaData);
     *      string htfText = htf.Serialize(parameterName, parameterValue);
     * </CODE>
     *
     * Any number of HtfText objects can be instantiated in the same host context.
     * Serialize and deserialize can also be done in pcontext.
     *
     */
    public class HtfText
    {

        #region Private declarations

        // statics from config_stwrapper.cpp
        private const string openingBrace = "{";
        private const string closingBrace = "}";
        private const string openingParentheses = "(";
        private const string closingParentheses = ")";
        private const string openingBracket = "[";
        private const string closingBracket = "]";
        /// <summary>
        /// The raw mode marker brackets a raw value: Element.Serialize writes it at both ends, and
        /// Element.Deserialize treats a leading '%' as the switch to raw parsing, searching for the
        /// second '%' only in the integer form.
        /// </summary>
        private const string rawModeMarker = "%";
        /// <summary>
        /// Block comment markers are written for the ValueRange and FieldNames annotations and are
        /// removed again by RemoveBlockComments in SimpleElement.Deserialize before a leaf value is
        /// parsed.
        /// </summary>
        private const string openingComment = "/*";
        private const string closingComment = "*/";
        /// <summary>
        /// '#' starts a line comment on input; KeyID.Serialize also writes it in front of the
        /// parameter label.
        /// </summary>
        private const string lineComment = "#";
        private const string comma = ",";
        private const string quote = "\"";
        /// <summary>
        /// Line feed only; RemoveLineComments looks for this character to end a comment, and
        /// HtfText.Serialize ends every parameter with it.
        /// </summary>
        private const string newLine = "\n";
        /// <summary>
        /// Backslash followed by carriage return, the form LineContinuation writes and the first
        /// form RemoveLineContinuations deletes.
        /// </summary>
        private const string lineContinuation = "\\\r";
        /// <summary>
        /// Backslash followed by line feed, deleted after the carriage-return form.
        /// </summary>
        private const string altLineContinuation = "\\\n";
        private const string colon = ":";
        private const string space = " ";
        /// <summary>
        /// Separator between the lower and upper bound in ValueRange comments, giving text such as
        /// 0x00..0xFF.
        /// </summary>
        private const string range = "..";

        // The PS metadata implementation. This has to be added to every HtfText
        // instantiation because static member initialisation is not possible.
        private readonly Metadata mMetadata;

        /// <summary>
        /// Widest field in bits. Integer code builds masks as ulong.MaxValue &gt;&gt; (64 - width):
        /// width 8 gives 0xFF and width 64 gives all ones. Width 0 asks for a shift of 64, which C#
        /// reduces to 0 for 64-bit operands, so it also gives all ones.
        /// </summary>
        internal const int BiggestFieldWidthAllowed = 64; // 64 bits


        /// <summary>
        /// Current indentation depth, in spaces, of the continuation lines written during
        /// serialization. Being static, one counter is shared by every HtfText instance and every
        /// nested element; ComplexOpen raises it before writing, ComplexClose lowers it after, and
        /// SimpleElement arrays add one more level between the two. It starts at -1 so the first
        /// ComplexOpen brings it to 0.
        /// </summary>
        private static int mIndentLevel = -1;

        /// <summary>
        /// Get next element in parserText up to next comma separator or newline.
        /// </summary>
        /// <param name="metadata">
        /// Metadata<br />
        /// The metadata
        /// </param>
        /// <param name="parserText">
        /// String<br />
        /// An input text, with leading and trailing space stripped. The input text
        /// is modified by extraction of the next element.
        /// </param>
        /// <param name="elementText">
        /// String (out)<br />
        /// Text extracted from parserText such that
        /// element = elementText + parserText (modified input text)
        /// </param>
        /// <returns>
        /// Boolean
        /// true if elementText is not empty and successful
        /// false if the end of the parserText is reached without finding a

        /// separator and elementText contains the remainder of the parserText
        /// string on return
        /// </returns>
        /// <remarks>
        /// Separators are defined as non-recursive commas and newline characters.
        /// HTF array, structure and complex elements are demarked by braces. The
        /// delimiters in such elements are ignored by this function which deals
        /// only with the outer level of delimiters.
        /// </remarks>
        private static bool GetNextElement(
            Metadata metadata,
            ref string parserText, out string elementText)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "parserText:\n'{0}'", parserText);

            // elementText stays empty when parserText is empty after trimming, because neither
            // loop runs.
            elementText = string.Empty;

            // Both loops advance this same counter, so the comma search continues where the brace
            // scan stopped.
            int charsExtracted = 0;
            // Trimming first matters: a leading space would otherwise be taken as a one-character
            // start and end the brace scan before a '{' is seen.
            parserText = parserText.Trim();

            // Nesting is only tracked for an element that starts with '{'. If the first character
            // is not a brace, the depth is 0 after one character and the loop stops; if it is '{',
            // the loop runs to the matching '}', so commas inside the braces are not treated as
            // separators.
            int braceDepth = 0;
            while (charsExtracted < parserText.Length)
            {
                string token = parserText[charsExtracted].ToString();
                if (string.Compare(token, openingBrace,
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    braceDepth++;
                }
                else if (string.Compare(token, closingBrace,
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    braceDepth--;
                }
                charsExtracted++;
                if (0 == braceDepth)
                {
                    break;
                }
            }

            // Second phase: scan on to the next comma, which stays at the head of parserText; the
            // only separator checked is a comma, and callers drop it with TrimStart. Trace for
            // "{1, 2}, 3": the brace scan stops after '}' having taken 6 characters, this loop
            // stops at once on ',', elementText becomes "{1, 2}" and parserText ", 3".
            while (charsExtracted < parserText.Length)
            {
                string thisToken = parserText[charsExtracted].ToString();
                if (string.Compare(thisToken, comma,
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    break;
                }
                charsExtracted++;
            }

            // Both parts are trimmed so the element has no surrounding spaces and the remainder
            // begins with its comma.
            if (charsExtracted > 0)
            {
                elementText = parserText.Substring(0, charsExtracted).Trim();
                parserText = parserText.Substring(charsExtracted).Trim();
            }

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "parserText:\n'{0}'", parserText);

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "elementText:\n'{0}'", elementText);

            // The result says whether text is left, not whether an element was found: for a last
            // element such as "3" the element is still returned in elementText while the method
            // gives false, which ArrayElement.Deserialize uses as its loop end after handling that
            // element.
            bool ok = (0 != string.Compare(parserText, string.Empty,
                StringComparison.OrdinalIgnoreCase));
            MessageHandler.DebugExit(ok);
            return ok;
        }


        /// <summary>
        /// Parse an raw-mode octet string from the head of the parseText.
        /// </summary>
        /// <param name="parseText">
        /// String (in/out)<br />
        /// An input text to be modified by stripping the head.
        /// </param>
        /// <param name="value">
        /// byte[] (out)<br />
        /// The octets of a raw mode octet string.
        /// </param>
        /// <returns>
        /// Boolean
        /// true if successful;
        /// false otherwise
        /// </returns>
        /// <remarks>
        /// Raw mode octet strings are enclosed in square brackets.
        /// </remarks>
        /// <seealso cref="ParseOctetString"/>
        private static bool ParseRawmodeOctetString(ref string parseText,
                                                    out byte[] value)
        {
            MessageHandler.DebugEntry();
            value = null;
            bool ok = true;
            parseText = parseText.Trim();

            // The first ']' anywhere closes the group, so the text must begin with '[' and have a
            // ']' after index 0 for the octets between them to be read.
            int closingBracketIndex = parseText.IndexOf(closingBracket, 0,
                StringComparison.OrdinalIgnoreCase);
            if (parseText.StartsWith(openingBracket,
                    StringComparison.OrdinalIgnoreCase)
                    && (closingBracketIndex > 0))
            {
                // The inside is split on spaces with empty entries dropped, and each entry is
                // parsed as a hex byte, so "[0a FF]" gives {0x0A, 0xFF}. A failed entry leaves 0
                // in its slot and clears ok, but the other entries are still parsed and value is
                // set to the whole array.
                string[] octetText = parseText.Substring(1,
                    closingBracketIndex - 1).Trim().Split(new char[] { ' ' },
                    StringSplitOptions.RemoveEmptyEntries);
                byte[] octets = new byte[octetText.Length];
                for (int index = 0; index < octetText.Length; index++)
                {
                    ok &= byte.TryParse(octetText[index], NumberStyles.HexNumber,
                        null, out octets[index]);
                }
                value = octets;

                // Cutting off the consumed group lets Element.Deserialize call this again while
                // the remainder starts with '['; for "[01] [02] %" the first call leaves "[02] %".
                parseText = parseText.Substring(closingBracketIndex + 1).Trim();
            }
            else
            {
                // Without a leading '[' or a later ']', value stays null and parseText keeps its
                // trimmed content.
                ok = false;
                MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                    "Invalid octet string format\n{0}", parseText);
            }

            MessageHandler.DebugExit(ok);
            return ok;
        }


        /// <summary>
        /// Remove all HTF block comments from the head of the parserText.
        /// </summary>
        /// <param name="parserText">
        /// String (in/out)<br />
        /// An input text to be modified by examination of the head for block comments
        /// and stripping of the comments when found.
        /// </param>
        /// <remarks>
        /// HTF block comments are enclosed in '/*' and '*/' tags.
        /// </remarks>
        internal static void RemoveBlockComments(ref string parserText)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                "parserText:\n'{0}'", parserText);

            // After each removal the search restarts at index 0, since removing text shifts every
            // later position.
            int commentBegin = parserText.IndexOf(openingComment, 0,
                StringComparison.OrdinalIgnoreCase);
            while (commentBegin >= 0)
            {
                int commentEnd = parserText.IndexOf(closingComment, commentBegin,
                    StringComparison.OrdinalIgnoreCase);
                if (commentEnd >= 0)
                {
                    string comment = parserText.Substring(commentBegin,
                        commentEnd - commentBegin + 2);
                    // Replace removes every copy of the same comment text anywhere in parserText,
                    // so identical comments all go in one pass.
                    parserText =
                        parserText.Replace(comment, String.Empty);

                }
                else
                {
                    // An opening tag with no closing tag ends the loop, and the text from that tag
                    // on stays in place.
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Mismatched comment in :\n'{0}'", parserText);
                    break;
                }
                commentBegin = parserText.IndexOf(openingComment, 0,
                    StringComparison.OrdinalIgnoreCase);
            }

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                "parserText:\n'{0}'", parserText);
            MessageHandler.DebugExit();
        }


        /// <summary>
        /// Remove all HTF line comments from the head of the parserText.
        /// </summary>
        /// <param name="parserText">
        /// String (in/out)<br />
        /// An input text to be modified by examination of the head for line comments
        /// and stripping of the comments when found.
        /// </param>
        /// <remarks>
        /// HTF line comments are preceded a '#' tag and terminated by a
        /// newline. The final newline is not removed.
        /// </remarks>
        private static void RemoveLineComments(ref string parserText)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                "parserText:\n'{0}'", parserText);

            // Each pass removes the first '#' through its line feed, then searches again from the
            // start of the text.
            int commentBegin = parserText.IndexOf(lineComment, 0,
                StringComparison.OrdinalIgnoreCase);
            while (commentBegin >= 0)
            {
                int commentEnd = parserText.IndexOf(newLine, commentBegin,
                    StringComparison.OrdinalIgnoreCase);
                if (commentEnd >= 0)
                {
                    // The length commentEnd - commentBegin + 1 includes the line feed itself in
                    // the removed span, so the commented line joins the next one. Example: "a #
                    // x\nb" becomes "a b".
                    string comment = parserText.Substring(commentBegin,
                        commentEnd - commentBegin + 1);
                    MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                        "Removing {0}", comment);
                    // As with block comments, Replace removes every identical copy of this comment
                    // text at once.
                    parserText =
                        parserText.Replace(comment, String.Empty);

                }
                else
                {
                    // A '#' with no later line feed ends the loop and is left in the text.
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Mismatched comment in :\n'{0}'", parserText);
                    break;
                }
                commentBegin = parserText.IndexOf(lineComment, 0,
                    StringComparison.OrdinalIgnoreCase);
            }

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                "parserText:\n'{0}'", parserText);
            MessageHandler.DebugExit();
        }


        /// <summary>
        /// Remove all HTF line continuations from the parserText.
        /// </summary>
        /// <param name="parserText">
        /// String (in/out)<br />
        /// An input text to be modified by stripping out any line continuations
        /// present.
        /// </param>
        /// <remarks>
        /// HTF line continuations are sequences of [backslash] [CR] [any spaces or
        /// tabs] or [backslash] [LF] [any spaces or tabs].
        /// </remarks>
        private static void RemoveLineContinuations(ref string parserText)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                "parserText:\n'{0}'", parserText);

            // Only the backslash and the line-break character are deleted; spaces or tabs after
            // them remain for later Trim calls to deal with. Because the CR form is replaced
            // first, a backslash-CR-LF sequence leaves its LF behind.
            parserText =
                parserText.Replace(lineContinuation, String.Empty);
            parserText =
                parserText.Replace(altLineContinuation, String.Empty);

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                "parserText:\n'{0}'", parserText);
            MessageHandler.DebugExit();
        }


        /// <summary>
        /// Remove complex braces if present from around the parserText.
        /// </summary>
        /// <param name="parserText">
        /// String (in/out)<br />
        /// An input text to be modified by stripping any opening and closing braces.
        /// </param>
        /// <returns>
        /// Boolean:<br />
        /// true when the opening and closing braces were removed;<br />
        /// false when none were present.
        /// </returns>
        /// <remarks>
        /// HTF deliniates complex values like strings, structures and arrays with braces.
        /// </remarks>
        private static bool RemoveComplexBraces(ref string parserText)
        {
            MessageHandler.DebugEntry();
            bool removed = false;
            parserText = parserText.Trim();

            // Both ends must hold a brace; then exactly one outer pair is removed and the inside
            // trimmed, so "{ 1, 2 }" gives "1, 2". Text with only one of the braces is returned
            // trimmed but otherwise unchanged, and false sends ArrayElement and StructureElement
            // to their non-brace paths.
            if (parserText.StartsWith(openingBrace,
                    StringComparison.OrdinalIgnoreCase)
                    && parserText.EndsWith(closingBrace,
                    StringComparison.OrdinalIgnoreCase))
            {
                removed = true;
                parserText = parserText.Substring(1,
                    parserText.Length - 2).Trim();
            }

            MessageHandler.DebugExit(removed);
            return removed;
        }


        /// <summary>
        /// Returns mIndentLevel spaces, appended after each line continuation so nested braces line
        /// up by depth.
        /// </summary>
        private static string Indent()
        {
            MessageHandler.DebugEntry();
            string text = new string(' ', mIndentLevel);
            MessageHandler.DebugExit(text);
            return text;
        }


        /// <summary>
        /// Builds the text that ends a serialized line: a space, backslash and carriage return,
        /// then spaces for the current depth. Its backslash-CR pair is the lineContinuation
        /// sequence, so RemoveLineContinuations deletes it when the text is read back.
        /// </summary>
        private static string LineContinuation()
        {
            MessageHandler.DebugEntry();
            StringBuilder train = new StringBuilder();
            train.Append(space); // we are NOT UNIX standard C in any way!
            train.Append('\\');
            train.Append('\r'); // Microsoft Windows only
            train.Append(Indent());
            string text = train.ToString();
            MessageHandler.DebugExit(text);
            return text;
        }


        /// <summary>
        /// Format the open part of a complex entity.
        /// </summary>
        /// <returns>
        /// String:<br />
        /// An opening brace.
        /// </returns>
        /// <remarks>
        /// HTF deliniates complex values like strings, structures and arrays with braces.
        /// This function returns an opening brace.
        /// </remarks>
        /// <seealso cref="ComplexClose"/>
        private static string ComplexOpen()
        {
            MessageHandler.DebugEntry();
            StringBuilder train = new StringBuilder();
            // The level is raised before the continuation is built, so the opening brace sits one
            // step deeper than its parent; ComplexClose lowers it only after writing, so the
            // closing brace sits at the same depth. Every caller pairs the two calls, which
            // returns mIndentLevel to its starting value once a serialization finishes without an
            // exception.
            mIndentLevel++;
            train.Append(LineContinuation());
            train.Append(openingBrace);

            string text = train.ToString();
            MessageHandler.DebugExit(text);
            return text;
        }


        /// <summary>
        /// Format the end part of a complex entity.
        /// </summary>
        /// <returns>
        /// String:<br />
        /// A closing brace.
        /// </returns>
        /// <remarks>
        /// HTF deliniates complex values like strings, structures and arrays with braces.
        /// This function returns a closing brace.
        /// </remarks>
        /// <seealso cref="ComplexOpen"/>
        private static string ComplexClose()
        {
            MessageHandler.DebugEntry();
            StringBuilder train = new StringBuilder();
            train.Append(LineContinuation());
            train.Append(closingBrace);
            // Lowered after the brace so that the next sibling continues at the parent's depth.
            mIndentLevel--;
            string text = train.ToString();
            MessageHandler.DebugExit(text);
            return text;
        }


        #endregion Private declarations


        #region Entry points from main calls

        /// <summary>
        /// Format the parameter text in HTF representation
        /// </summary>
        /// <param name="value">
        /// KeyValuePair<string,object><br />
        /// A KeyValuePair<string,object> id of the parameter and the value to be formatted
        /// </param>
        /// <param name="commentStyle">
        /// HtfText.CommentStyles<br />
        /// The comment style or styles to apply to the output.
        /// </param>
        public string Serialize(KeyValuePair<string, object> value,
                                CommentStyles commentStyle)
        {
            MessageHandler.DebugEntry();

            // ---------------------------------------------
            System.Text.StringBuilder result =
                new System.Text.StringBuilder();
            // A new Element is built for each call and chooses raw, array or single form; the
            // returned text holds only the value, without the 'name =' head, followed by one line
            // feed.
            result.Append(new Element(mMetadata).Serialize(value, commentStyle));
            result.Append(HtfText.newLine);


            // ---------------------------------------------
            string text = result.ToString();
            MessageHandler.DebugExit(text);
            return text;
        }


        /// <summary>
        /// Parse the supplied string to find the corresponding value according to
        /// the HTF representation used in this type of parameter.
        /// </summary>
        /// <param name="parserText">
        /// String<br />
        /// The raw HTF context read from a file.
        /// </param>
        /// <param name="value">
        /// Object (out)<br />
        /// The decoded HTF value.
        /// </param>
        /// <returns>
        /// Boolean<br />
        /// True if successful; otherwise false
        /// </returns>
        public bool Deserialize(string parserText, out KeyValuePair<string, object> value)
        {
            MessageHandler.DebugEntry();
            // Null and empty input are both reported as ArgumentNullException.
            if (string.IsNullOrEmpty(parserText))
            {
                throw new ArgumentNullException("parserText");
            }

            bool ok = false;
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "parserText:\n'{0}'", parserText);

            // Only CR and LF are trimmed from the ends here; spaces are left for the later Trim
            // calls.
            char[] stripChar = { '\r', '\n' };
            parserText = parserText.TrimStart(stripChar);
            parserText = parserText.TrimEnd(stripChar);

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "parserText:\n'{0}'", parserText);

            // Comments are removed before continuations, so a backslash at the end of a '#' line
            // goes out with the comment; if continuations were removed first, the following line
            // would be joined onto the comment line.
            RemoveLineComments(ref parserText);

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "parserText:\n'{0}'", parserText);

            RemoveLineContinuations(ref parserText);

            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
            "parserText:\n'{0}'", parserText);

            // Validate checks the 'key =' head against this metadata; once an '=' is found it
            // leaves parserText holding only the value text after it, whether or not the key
            // matches.
            KeyID keyID = new KeyID(mMetadata);
            if (keyID.Validate(ref parserText))
            {
                // Block comments are still in the text here; SimpleElement.Deserialize strips them
                // just before a leaf is parsed.
                ok = new Element(mMetadata).Deserialize(parserText, out value);
            }
            else
            {
                MessageHandler.DebugBasic("Failed to find PSID in metadata");
                // On a key mismatch the result pair carries the metadata name and an Exception,
                // and false is returned.
                value = new KeyValuePair<string, object>(mMetadata.Name, new Exception(
                    "Failed to find PSID in metadata"));
            }

            MessageHandler.DebugExit(ok);
            return ok;
        }


        /// <summary>
        /// Get an empty element (according to the metadata)
        /// </summary>
        /// <returns>
        /// Object
        /// The object may be string, int, array or complex
        /// depending on the HTF type and size.
        /// </returns>
        public KeyValuePair<string, object> Empty
        {
            get
            {
                MessageHandler.DebugEntry();
                // Delegates to Element.Empty; for array metadata this gives one element's empty
                // value rather than an array.
                KeyValuePair<string, object> value = new Element(mMetadata).Empty;
                MessageHandler.DebugExit(value);
                return value;
            }
        }


        #endregion Entry points from main calls


        /// <summary>
        /// Create an instance of the HTF data type
        /// </summary>
        /// <param name="metadata">
        /// The metadata
        /// </param>
        public HtfText(Metadata metadata)
        {
            MessageHandler.DebugEntry();
            if (metadata == null)
            {
                throw new ArgumentNullException("metadata");
            }
            // Details is checked here too because much of the element code reads Details.Enums and
            // Details.StructFields without a null check of its own.
            if (metadata.Details == null)
            {
                throw new ArgumentNullException("metadata (details)");
            }
            mMetadata = metadata;
            MessageHandler.DebugExit();
        }


        /// <summary>
        /// Comment styles that can be applied to the HTF output.
        /// </summary>
        [Flags]
        public enum CommentStyles : int
        {
            /// <summary>
            /// Flags can be combined, e.g. FieldNames | ValueRange is 3. Several serializers test
            /// single bits with &amp;, while ArrayElement.Format and StructureElement.Serialize
            /// also treat any nonzero value as a reason to add line breaks.
            /// </summary>
            None = 0,
            FieldNames = 1,
            ValueRange = 2,
        }


        #region Implementation of intermediate elements

        /// <summary>
        /// Base element for all elements.
        /// </summary>
        private abstract class BaseElement
        {
             #region Member declarations

            /// <summary>
            /// Metadata for this element; subclasses build child elements from it or, for structure
            /// fields, from each field's own MetaData.
            /// </summary>
            protected internal Metadata mMetadata;

            #endregion Member declarations


            #region Implementation of abstract methods


            /// <summary>
            /// Create an instance of a structure of HTF formatted PS items.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public BaseElement(Metadata metadata)
            {
                MessageHandler.DebugEntry();
                mMetadata = metadata;
                MessageHandler.DebugExit();
            }


            /// <summary>
            /// Serialize element to HTF format.
            /// </summary>
            /// <param name="value">
            /// KeyValuePair<string,object><br />
            /// The KeyValuePair<string,object> containing the value to be serialized.
            /// </param>
            /// <param name="commentStyle">
            /// HtfText.CommentStyles<br />
            /// The comment style or styles to apply to the output.
            /// </param>
            /// <returns>
            /// String<br />
            /// The HTF formatted text.
            /// </returns>
            internal abstract string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle);


            /// <summary>
            /// Deserialize element from HTF format.
            /// </summary>
            /// <param name="text">
            /// String (in/out)<br />
            /// The HTF input text. On return this text will be stripped back to the
            /// delimiter at the end of the parsed input.
            /// </param>
            /// <param name="value">
            /// KeyValuePair<string,object> (out)<br />
            /// A KeyValuePair<string,object> containing the value deserialized from the
            /// HTF input
            /// </param>
            /// <returns>
            /// Boolean<br />
            /// True if successful; otherwise false.
            /// </returns>
            internal abstract bool Deserialize(string text,
                out KeyValuePair<string, object> value);


            /// <summary>
            /// Get an empty element.
            /// </summary>
            /// <returns>
            /// KeyValuePair<string,object>
            /// A KeyValuePair<string,object> containing the KeyValuePair<string,object>
            /// object depends on the type of the element.
            /// </returns>
            internal abstract KeyValuePair<string, object> Empty { get; }


            #endregion Implementation of abstract methods

        }//--- BaseElement class


        /// <summary>
        /// Element class for string elements (unicode, octet).
        /// </summary>
        private sealed class StringElement : BaseElement
        {

            #region Private methods

            /// <summary>
            /// Writes a unicode string in double quotes, so ab becomes "ab". A null value gives the
            /// placeholder Unicode string without quotes. Breaking the Min or Max length only
            /// produces a log line; the text is written anyway.
            /// </summary>
            private string FormatUnicodeString(object value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();
                if (value == null)
                {
                    result.Append("Unicode string");
                }
                else
                {
                    string formatted = Convert.ToString(value);
                    if (formatted.Length < mMetadata.Min)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "String length {0} is < max {1}",
                            formatted.Length, mMetadata.Min);
                    }
                    if (formatted.Length > mMetadata.Max)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "String length {0} is > max {1}",
                            formatted.Length, mMetadata.Max);
                    }
                    result.Append(quote);
                    result.Append(formatted);
                    result.Append(quote);
                }
                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            /// <summary>
            /// The text must start and end with a double quote; the inside is trimmed, so " ab "
            /// reads back as ab. A length outside Min..Max is only logged. Without quotes, ok is
            /// false and value stays an empty string.
            /// </summary>
            private bool ParseUnicodeString(string text, out object value)
            {
                MessageHandler.DebugEntry();
                value = string.Empty;

                bool ok = false;
                if (text.StartsWith(quote, StringComparison.OrdinalIgnoreCase)
                        && text.EndsWith(quote, StringComparison.OrdinalIgnoreCase))
                {
                    text = text.Substring(1, text.Length - 2).Trim();
                    if (text.Length < mMetadata.Min)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "String length {0} is < max {1}", text.Length, mMetadata.Min);
                    }
                    if (text.Length > mMetadata.Max)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "String length {0} is > max {1}", text.Length, mMetadata.Max);
                    }
                    value = text;
                    ok = true;
                }
                else
                {
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Invalid unicode string format\n{0}", text);
                }
                MessageHandler.DebugExit(ok);
                return ok;
            }


            /// <summary>
            /// Writes octets as colon-separated two-digit uppercase hex; a null value gives the
            /// fixed placeholder of six __ groups.
            /// </summary>
            private string FormatMACAddress(object value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();
                if (value == null)
                {
                    result.Append("__:__:__:__:__:__");
                }
                else
                {
                    byte[] octets = (byte[])value;
                    if (octets.Length < mMetadata.Min)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Octet string length {0} is < max {1}", octets.Length, mMetadata.Min);
                    }
                    if (octets.Length > mMetadata.Max)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Octet string length {0} is > max {1}", octets.Length, mMetadata.Max);
                    }
                    // The loop runs to Min, not to the array length: octets past Min are not
                    // written and positions past the end of the array print as __. A colon follows
                    // an octet only while a later octet exists, so Min 6 with six octets gives
                    // 00:1A:2B:3C:4D:5E.
                    for (int index = 0; index < mMetadata.Min; index++)
                    {
                        if (index < octets.Length)
                        {
                            result.Append(octets[index].ToString("X2", CultureInfo.InvariantCulture));
                        }
                        else
                        {
                            result.Append("__");
                        }
                        if (index < octets.Length - 1)
                        {
                            result.Append(colon);
                        }
                    }
                }
                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            /// <summary>
            /// Reads colon-separated hex bytes back into a byte[]; unlike the octet string form, no
            /// brackets are required.
            /// </summary>
            private bool ParseMACAddress(string text, out object value)
            {
                MessageHandler.DebugEntry();

                bool ok = true;
                text = text.Trim();
                // Splitting on ':' drops empty entries, so 00::1A gives two octets; 00:1a:FF gives
                // {0x00, 0x1A, 0xFF}. A failed entry leaves 0 and clears ok, but the array is
                // returned either way and its length is only logged against Min and Max.
                string[] octetText = text.Split(new char[] { ':' }, StringSplitOptions.RemoveEmptyEntries);
                byte[] octets = new byte[octetText.Length];
                for (int index = 0; index < octetText.Length; index++)
                {
                    ok &= byte.TryParse(octetText[index], NumberStyles.HexNumber,
                        null, out octets[index]);
                }
                if (octets.Length < mMetadata.Min)
                {
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "MAC address string length {0} is < max {1}", octets.Length, mMetadata.Min);
                }
                if (octets.Length > mMetadata.Max)
                {
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "MAC address string length {0} is > max {1}", octets.Length, mMetadata.Max);
                }
                value = octets;
                MessageHandler.DebugExit(ok);
                return ok;
            }


            /// <summary>
            /// Writes the octets as two-digit uppercase hex inside square brackets, with a space
            /// after [ and before ], so {0x0A, 0x1B} gives [ 0A 1B ]. A null value gives the
            /// placeholder [ __ ...]. This bracketed form is also what ParseRawmodeOctetString
            /// reads.
            /// </summary>
            private string FormatOctetString(object value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();
                if (value == null)
                {
                    result.Append(openingBracket);
                    result.Append(" __ ...");
                    result.Append(closingBracket);
                }
                else
                {
                    byte[] octets = (byte[])value;
                    result.Append(openingBracket);
                    result.Append(space);
                    if (octets.Length < mMetadata.Min)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Octet length {0} is < max {1}", octets.Length, mMetadata.Min);
                    }
                    if (octets.Length > mMetadata.Max)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Octet length {0} is > max {1}", octets.Length, mMetadata.Max);
                    }
                    for (int index = 0; index < octets.Length; index++)
                    {
                        result.Append(octets[index].ToString("X2", CultureInfo.InvariantCulture));
                        if (index < octets.Length - 1)
                        {
                            result.Append(space);
                        }
                    }
                    result.Append(space);
                    result.Append(closingBracket);
                }
                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            private bool ParseOctetString(string text, out object value)
            {
                MessageHandler.DebugEntry();
                value = null;

                bool ok = true;
                text = text.Trim();
                // The text must be exactly one bracketed group. Otherwise value stays null, and ok
                // is cleared on that path.
                if (text.StartsWith(openingBracket, StringComparison.OrdinalIgnoreCase)
                        && text.EndsWith(closingBracket, StringComparison.OrdinalIgnoreCase))
                {
                    // Example: "[ 0a 1B ]" gives {0x0A, 0x1B}. Entries are split on spaces and
                    // parsed as hex bytes; a failed entry leaves 0 and clears ok while the rest
                    // are still parsed, and a length outside Min..Max only produces a log line.
                    text = text.Substring(1, text.Length - 2).Trim();
                    string[] octetText = text.Split(new char[] { ' ' },
                        StringSplitOptions.RemoveEmptyEntries);
                    byte[] octets = new byte[octetText.Length];
                    for (int index = 0; index < octetText.Length; index++)
                    {
                        ok &= byte.TryParse(octetText[index], NumberStyles.HexNumber, null,
                            out octets[index]);
                    }
                    if (octets.Length < mMetadata.Min)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "String length {0} is < max {1}", octets.Length, mMetadata.Min);
                    }
                    if (octets.Length > mMetadata.Max)
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "String length {0} is > max {1}", octets.Length, mMetadata.Max);
                    }
                    value = octets;
                }
                else
                {
                    ok = false;
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Invalid octet string format\n{0}", text);
                }
                MessageHandler.DebugExit(ok);
                return ok;
            }


            #endregion Private methods


            #region Implementation of BaseElement inherited methods

            /// <summary>
            /// Format picks the text form, compared ordinally ignoring case: unicode_string,
            /// mac_addr, or otherwise the bracketed octet string. The comment style is passed on,
            /// but none of the three formatters writes comments.
            /// </summary>
            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();
                string text = string.Empty;

                if (string.Compare(mMetadata.Format, "unicode_string",
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    text = FormatUnicodeString(value.Value, commentStyle);
                }
                else if (string.Compare(mMetadata.Format, "mac_addr",
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    text = FormatMACAddress(value.Value, commentStyle);
                }
                else
                {
                    text = FormatOctetString(value.Value, commentStyle);
                }
                MessageHandler.DebugExit(text);
                return text;
            }


            /// <summary>
            /// Uses the same Format choice as Serialize. The returned pair always carries the
            /// metadata name; its value is whatever the parser produced, which may be null, an
            /// empty string or a partly filled array when ok is false.
            /// </summary>
            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                object elementValue = null;
                bool ok = true;

                if (string.Compare(mMetadata.Format, "unicode_string",
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    ok = ParseUnicodeString(text, out elementValue);
                }
                else if (string.Compare(mMetadata.Format, "mac_addr",
                        StringComparison.OrdinalIgnoreCase) == 0)
                {
                    ok = ParseMACAddress(text, out elementValue);
                }
                else
                {
                    ok = ParseOctetString(text, out elementValue);
                }

                value = new KeyValuePair<string, object>(mMetadata.Name, elementValue);
                MessageHandler.DebugExit(ok);
                return ok;
            }


            /// <summary>
            /// For every Format value, including unicode_string, the empty value is a zero-length
            /// byte array.
            /// </summary>
            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();
                    KeyValuePair<string, object> value = new KeyValuePair<string, object>(
                        mMetadata.Name, new byte[0]);
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement inherited methods


            /// <summary>
            /// Preserve the base constructor.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public StringElement(Metadata metadata) :
                base(metadata)
            { }

        }//--- StringElement class


        /// <summary>
        /// Element class for uint elements (uint8U-uint64U, idU, int16U, int32U, etc.).
        /// This also handles character elements (charU).
        /// </summary>
        private sealed class UIntElement : BaseElement
        {

            #region Member data declarations

            /// <summary>
            /// Bit width used for the hex digit count, the mask and the range comment; 0 when the
            /// one-argument constructor is used.
            /// </summary>
            private readonly int mBitWidth;

            #endregion Member data declarations


            #region Static methods used elsewhere

            /// <summary>
            /// Shared number formatter, also used by Element for raw values. Hex output is 0x plus
            /// (width + 3) / 4 uppercase digits: width 12 gives three digits, so 0x1234 is masked
            /// to 0x234 and printed 0x234. A null value prints that many underscores, e.g. 0x___,
            /// or a single _ in decimal. Width 0 gives a full mask and as few digits as needed.
            /// Convert.ToUInt64 throws OverflowException for negative numbers.
            /// </summary>
            internal static string Format(object value, bool hexMode, int hexWidth)
            {
                MessageHandler.DebugEntry();
                System.Text.StringBuilder formatted =
                    new System.Text.StringBuilder();
                if (hexMode)
                {
                    formatted.Append("0x");
                }
                if (value == null)
                {
                    if (hexMode)
                    {
                        hexWidth = (hexWidth + 3) / 4;
                        formatted.Append(new string('_', hexWidth));
                    }
                    else
                    {
                        formatted.Append("_");
                    }
                }
                else
                {
                    ulong uintValue = Convert.ToUInt64(value, CultureInfo.InvariantCulture);
                    if (hexMode)
                    {
                        ulong hexMask = (ulong.MaxValue) >>
                            (HtfText.BiggestFieldWidthAllowed - hexWidth);
                        uintValue = uintValue & hexMask;
                        hexWidth = (hexWidth + 3) / 4;
                        formatted.Append(uintValue.ToString(
                            string.Format(CultureInfo.InvariantCulture,
                                "X{0}", hexWidth), CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        formatted.Append(uintValue.ToString(CultureInfo.InvariantCulture));
                    }
                }
                string text = formatted.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }

            #endregion Static methods used elsewhere


            #region Implementation of BaseElement abstract methods

            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();
                bool hexMode = true;
                // Hex is the default; only unsigned_decimal and signed_decimal, in any case,
                // switch to decimal. A missing Format keeps hex.
                if (!string.IsNullOrEmpty(mMetadata.Format))
                {
                    switch (mMetadata.Format.ToUpperInvariant())
                    {
                        case "UNSIGNED_DECIMAL":
                        case "SIGNED_DECIMAL":
                            hexMode = false;
                            break;
                    }
                }

                System.Text.StringBuilder formatted =
                    new System.Text.StringBuilder();
                formatted.Append(Format(value.Value, hexMode, mBitWidth));

                if ((commentStyle & CommentStyles.ValueRange) != 0)
                {
                    ulong valueMin = (ulong.MinValue) >>
                        (HtfText.BiggestFieldWidthAllowed - mBitWidth);
                    ulong hardwareMinimum = Math.Max((ulong)mMetadata.Min, valueMin);
                    ulong valueMax = (ulong.MaxValue) >>
                        (HtfText.BiggestFieldWidthAllowed - mBitWidth);
                    ulong hardwareMaximum =
                        Math.Min((ulong)mMetadata.Max, valueMax);
                    formatted.Append(space);
                    formatted.Append(openingComment);
                    formatted.Append(space);
                    formatted.Append(Format(hardwareMinimum, hexMode, mBitWidth));
                    formatted.Append(range);
                    formatted.Append(Format(hardwareMaximum, hexMode, mBitWidth));
                    formatted.Append(space);
                    formatted.Append(closingComment);
                }

                string text = formatted.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                // Case is folded to upper and every trailing U removed, so 0x1fu is read as 0X1F.
                text = text.ToUpperInvariant();
                if (text.EndsWith("U", StringComparison.OrdinalIgnoreCase))
                {
                    text = text.TrimEnd(new char[] { 'U' });
                }
                ulong integer;
                bool ok;
                // A 0X prefix selects hex: every 0X pair is removed and the rest parsed, so 0x1F
                // gives 31. Otherwise the text is decimal under NumberStyles.Integer, which
                // accepts a sign, though a negative number does not fit a ulong and fails.
                if (text.StartsWith("0X", StringComparison.OrdinalIgnoreCase))
                {
                    text = text.Replace("0X", string.Empty);
                    ok = ulong.TryParse(text, NumberStyles.HexNumber,
                        CultureInfo.InvariantCulture, out integer);
                }
                else
                {
                    ok = ulong.TryParse(text, NumberStyles.Integer,
                        CultureInfo.InvariantCulture, out integer);
                }
                // No check against the width or Min and Max is made here, so 0x1FF is returned as
                // 511 even for an 8-bit field. On failure the pair still carries 0.
                value = new KeyValuePair<string, object>(mMetadata.Name, integer);
                MessageHandler.DebugExit(ok);
                return ok;
            }


            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();
                    // The empty value is Min cast to ulong.
                    ulong emptyValue = (ulong)mMetadata.Min;
                    KeyValuePair<string, object> value = new KeyValuePair<string, object>(
                        mMetadata.Name, emptyValue);
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement abstract methods


            /// <summary>
            /// Create an instance of the UIntElement class.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            /// <param name="bitWidth">
            /// Integer<br />
            /// The size in bits required for this element.
            /// </param>
            public UIntElement(Metadata metadata, int bitWidth) :
                base(metadata)
            {
                MessageHandler.DebugEntry();
                mBitWidth = bitWidth;
                MessageHandler.DebugExit();
            }


            /// <summary>
            /// My default constructor.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public UIntElement(Metadata metadata) :
                this(metadata, 0)
            { }

        }//--- UIntElement class


        /// <summary>
        /// Element class for int elements (int8S-int64S, int16, int32, etc.).
        /// </summary>
        private sealed class IntElement : BaseElement
        {

            #region Member data declarations

            private readonly int mBitWidth;

            #endregion Member data declarations


            #region Static methods used elsewhere

            /// <summary>
            /// Same layout as UIntElement.Format but on a long. In hex the value is masked to the
            /// width first, so a negative shows its two's complement: -1 at width 8 becomes 0xFF.
            /// Decimal output keeps the sign, e.g. -5.
            /// </summary>
            internal static string Format(object value, bool hexMode, int hexWidth)
            {
                MessageHandler.DebugEntry();
                System.Text.StringBuilder formatted =
                    new System.Text.StringBuilder();
                if (hexMode)
                {
                    formatted.Append("0x");
                }
                if (value == null)
                {
                    if (hexMode)
                    {
                        hexWidth = (hexWidth + 3) / 4;
                        formatted.Append(new string('_', hexWidth));
                    }
                    else
                    {
                        formatted.Append("_");
                    }
                }
                else
                {
                    long intValue = Convert.ToInt64(value, CultureInfo.InvariantCulture);
                    if (hexMode)
                    {
                        ulong hexMask = (ulong.MaxValue) >>
                            (HtfText.BiggestFieldWidthAllowed - hexWidth);
                        intValue = intValue & (long)hexMask;
                        hexWidth = (hexWidth + 3) / 4;
                        formatted.Append(intValue.ToString(
                            string.Format(CultureInfo.InvariantCulture,
                                "X{0}", hexWidth), CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        formatted.Append(intValue.ToString(CultureInfo.InvariantCulture));
                    }
                }
                string text = formatted.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }

            #endregion Static methods used elsewhere


            #region Implementation of BaseElement abstract methods

            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();
                bool hexMode = false;
                bool unsigned = false;
                // Signed decimal is the default. unsigned_decimal only changes the upper range
                // bound; hexadecimal also switches the value and range to hex.
                if (!string.IsNullOrEmpty(mMetadata.Format))
                {
                    switch (mMetadata.Format.ToUpperInvariant())
                    {
                        case "SIGNED_DECIMAL":
                            // default is okay
                            break;
                        case "UNSIGNED_DECIMAL":
                            unsigned = true;
                            break;
                        case "HEXADECIMAL":
                            unsigned = true;
                            hexMode = true;
                            break;
                    }
                }

                System.Text.StringBuilder formatted =
                    new System.Text.StringBuilder();
                formatted.Append(Format(value.Value, hexMode, mBitWidth));

                if ((commentStyle & CommentStyles.ValueRange) != 0)
                {
                    long minSigned = (long.MinValue) >>
                        (HtfText.BiggestFieldWidthAllowed - mBitWidth);
                    long valueMin = Math.Max(mMetadata.Min, minSigned);
                    long maxSigned = (long.MaxValue) >>
                        (HtfText.BiggestFieldWidthAllowed - mBitWidth);
                    long valueMax = Math.Min(mMetadata.Max, maxSigned);
                    if (unsigned)
                    {
                        maxSigned = (long)(ulong.MaxValue >>
                            (HtfText.BiggestFieldWidthAllowed - mBitWidth));
                        valueMax = Math.Min(mMetadata.Max, maxSigned);
                    }
                    formatted.Append(space);
                    formatted.Append(openingComment);
                    formatted.Append(space);
                    formatted.Append(Format(valueMin, hexMode, mBitWidth));
                    formatted.Append(range);
                    formatted.Append(Format(valueMax, hexMode, mBitWidth));
                    formatted.Append(space);
                    formatted.Append(closingComment);
                }

                string text = formatted.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                // A trailing U is tolerated on a signed field: it is logged and trimmed before
                // parsing.
                if (text.EndsWith("U", StringComparison.OrdinalIgnoreCase))
                {
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Unsigned number ({0}) passed to Int", text);
                    text = text.TrimEnd(new char[] { 'U' });
                }
                long integer;
                bool ok;
                // A 0x prefix is parsed as hex from the third character on. Hex above the signed
                // limit of the width is read as a negative number of that width: width 8 and 0xFF
                // give 255, above 127, so the sbyte cast yields -1; width 16 and 0x8000 give
                // -32768.
                if (text.StartsWith("0X", StringComparison.OrdinalIgnoreCase))
                {
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Hex number ({0}) passed to Int", text);
                    ok = long.TryParse(text.Substring(2), NumberStyles.HexNumber,
                        CultureInfo.InvariantCulture, out integer);
                    if (ok)
                    {
                        long maxSigned = (long.MaxValue) >>
                            (HtfText.BiggestFieldWidthAllowed - mBitWidth);
                        if (integer > maxSigned)
                        {
                            // The case is chosen by width / 8; results of 3 or 8, and any value
                            // not listed, keep the parsed number unchanged.
                            switch (mBitWidth / 8)
                            {
                                case 3:
                                case 8:
                                    // do nothing
                                    break;
                                case 1:
                                    integer = (sbyte)integer;
                                    break;
                                case 2:
                                    integer = (short)integer;
                                    break;
                                case 4:
                                    integer = (int)integer;
                                    break;
                            }
                        }
                    }
                }
                else
                {
                    // Decimal text is parsed with its sign, e.g. -5. No check against width, Min
                    // or Max is made, and on failure the pair carries 0.
                    ok = long.TryParse(text, NumberStyles.Integer,
                        CultureInfo.InvariantCulture, out integer);
                }

                value = new KeyValuePair<string, object>(mMetadata.Name, integer);
                MessageHandler.DebugExit(ok);
                return ok;
            }


            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();
                    // The empty value is 0 pulled into Min..Max: Min 5 and Max 10 give 5; Min -10
                    // and Max -3 give -3.
                    long emptyValue = 0;
                    if (emptyValue > mMetadata.Max)
                    {
                        emptyValue = mMetadata.Max;
                    }
                    if (emptyValue < mMetadata.Min)
                    {
                        emptyValue = mMetadata.Min;
                    }
                    KeyValuePair<string, object> value = new KeyValuePair<string, object>(
                        mMetadata.Name, emptyValue);
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement abstract methods


            /// <summary>
            /// Create an instance of the IntElement class.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            /// <param name="bitWidth">
            /// Integer<br />
            /// The size in bits required for this element.
            /// </param>
            public IntElement(Metadata metadata, int bitWidth) :
                base(metadata)
            {
                MessageHandler.DebugEntry();
                mBitWidth = bitWidth;
                MessageHandler.DebugExit();
            }


            /// <summary>
            /// My default constructor.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public IntElement(Metadata metadata) :
                this(metadata, 0)
            { }

        }//--- IntElement class


        /// <summary>
        /// Element class for enum elements.
        /// </summary>
        private sealed class EnumElement : BaseElement
        {

            #region Private methods

            /// <summary>
            /// Turns a value into an enumerator name from Details.Enums: a boxed int picks the
            /// first name with that number, and a string is written only if it matches a name
            /// exactly, case included. null gives _, while an unmatched number, unmatched string or
            /// any other boxed type, such as a long, gives an empty string.
            /// </summary>
            internal string Format(object value)
            {
                MessageHandler.DebugEntry();
                System.Text.StringBuilder formatted =
                    new System.Text.StringBuilder();
                if (value == null)
                {
                    formatted.Append("_");
                }
                else if (typeof(int) == value.GetType())
                {
                    int intValue = (int)value;
                    foreach (KeyValuePair<string, int> item in mMetadata.Details.Enums)
                    {
                        if (intValue == item.Value)
                        {
                            formatted.Append(item.Key);
                            break;
                        }
                    }
                }
                else if (typeof(string) == value.GetType())
                {
                    string text = (string)value;
                    foreach (KeyValuePair<string, int> item in mMetadata.Details.Enums)
                    {
                        if (0 == string.Compare(text, item.Key,
                                StringComparison.Ordinal))
                        {
                            formatted.Append(item.Key);
                            break;
                        }
                    }
                }

                string formattedValue = formatted.ToString();
                MessageHandler.DebugExit(formattedValue);
                return formattedValue;
            }

            #endregion Private methods


            #region Implementation of BaseElement methods

            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder formatted =
                    new System.Text.StringBuilder();
                formatted.Append(Format(value.Value));

                if ((commentStyle & CommentStyles.ValueRange) != 0)
                {
                    formatted.Append(space);
                    formatted.Append(openingComment);
                    formatted.Append(space);
                    int tokenCount = 1;
                    foreach (KeyValuePair<string, int> item in mMetadata.Details.Enums)
                    {
                        formatted.Append(Format(item.Key));
                        formatted.Append(openingParentheses);
                        formatted.Append(IntElement.Format((long)item.Value,
                            false, 0));
                        formatted.Append(closingParentheses);
                        // tokenCount counts from 1, so the separator is left out after the last
                        // enumerator.
                        if (tokenCount < mMetadata.Details.Enums.Count)
                        {
                            formatted.Append(" | ");
                        }
                        tokenCount++;
                    }
                    formatted.Append(space);
                    formatted.Append(closingComment);
                }

                string text = formatted.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                bool ok = false;
                // The text is upper-cased first and names are then compared ignoring case, so on
                // and ON both find ON.
                text = text.ToUpperInvariant();
                object enumValue = null;

                // Text starting with a digit is read as a number: trailing U removed, then an int
                // parse; the number is stored as is and not checked against the enumerator list.
                // Anything else is looked up by name, and no match leaves ok false and the value
                // null.
                if (char.IsNumber(text, 0))
                {
                    if (text.EndsWith("U", StringComparison.OrdinalIgnoreCase))
                    {
                        text = text.TrimEnd(new char[] { 'U' });
                    }
                    int integer;
                    ok = int.TryParse(text, NumberStyles.Integer,
                        CultureInfo.InvariantCulture, out integer);
                    if (ok)
                    {
                        enumValue = integer;
                    }
                }
                else
                {
                    foreach (KeyValuePair<string, int> item in mMetadata.Details.Enums)
                    {
                        if (string.Compare(text, item.Key,
                                StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            enumValue = item.Value;
                            ok = true;
                            break;
                        }
                    }
                }

                value = new KeyValuePair<string, object>(mMetadata.Name, enumValue);
                MessageHandler.DebugExit(ok);
                return ok;
            }

            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();
                    // The empty value is the number of the first enumerator in Details.Enums, or
                    // null when Details or Enums is missing or holds no entries.
                    object emptyValue = null;
                    if (mMetadata.Details != null)
                    {
                        if (mMetadata.Details.Enums != null)
                        {
                            foreach (KeyValuePair<string, int> item in mMetadata.Details.Enums)
                            {
                                emptyValue = item.Value;
                                break;
                            }
                        }
                    }
                    KeyValuePair<string, object> value = new KeyValuePair<string, object>(
                        mMetadata.Name, emptyValue);
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement methods


            /// <summary>
            /// Create an instance of the EnumElement class.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public EnumElement(Metadata metadata) :
                base(metadata)
            { }

        }//--- EnumElement class


        /// <summary>
        /// Element class for simple elements.
        /// </summary>
        private sealed class SimpleElement : BaseElement
        {

            #region Member data declarations

            /// <summary>
            /// Bit width from a structure field; 0 lets each integer type use its own default size.
            /// </summary>
            private readonly int mBitWidth;

            #endregion Member data declarations


            #region Implementation of BaseElement abstract methods

            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();
                string text = string.Empty;

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();
                int count = 1;

                // isArray and count decide how many values the Simple branch writes: an array with
                // a null value writes ArrayMinLength placeholders, an array given an object[]
                // writes one per item, and an array given anything else is written as a single
                // value.
                bool isArray = mMetadata.IsArray;

                if (isArray)
                {
                    if (value.Value == null)
                    {
                        count = mMetadata.ArrayMinLength;
                    }
                    else if (typeof(object[]) == value.Value.GetType())
                    {
                        count = ((object[])value.Value).GetLength(0);
                    }
                    else
                    {
                        isArray = false;
                    }
                }

                // Structure and Enum values are passed on whole, without the array loop; any other
                // metadata type leaves text empty.
                switch (mMetadata.MetadataType)
                {
                    case MetadataTypes.Structure:
                        text = new StructureElement(mMetadata).Serialize(value, commentStyle);
                        break;

                    case MetadataTypes.Enum:
                        text = new EnumElement(mMetadata).Serialize(value, commentStyle);
                        break;

                    case MetadataTypes.Simple:
                        if (isArray)
                        {
                            // Array form: ComplexOpen adds one level for the brace and the extra
                            // increment indents the items one level further; both are undone in
                            // reverse order after the loop.
                            result.Append(ComplexOpen());
                            mIndentLevel++;
                            result.Append(LineContinuation());
                        }
                        for (int index = 0; index < count; index++)
                        {
                            // Each pass starts from the whole pair; for an object[] the index-th
                            // item is used, and it must be a boxed KeyValuePair<string, object>.
                            KeyValuePair<string, object> element = value;
                            if (element.Value != null && typeof(object[]) == value.Value.GetType())
                            {
                                if (index < ((object[])value.Value).GetLength(0))
                                {
                                    element = (KeyValuePair<string, object>)((object[])value.Value)[index];
                                }
                                else
                                {
                                    element = new KeyValuePair<string, object>(mMetadata.Name, null);
                                }
                            }
                            // A zero mBitWidth falls back to the type's size of 8, 16, 32 or 64
                            // bits; a nonzero width from a structure field overrides it, which
                            // changes the hex digit count, the mask and the range comment. unknown
                            // writes nothing for that slot.
                            switch (mMetadata.SimpleType)
                            {
                                case SimpleElementTypes.String:
                                    result.Append(new StringElement(mMetadata).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.uint8:
                                    result.Append(new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        8 : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.uint16:
                                    result.Append(new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        16 : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.uint32:
                                    result.Append(new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        32 : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.uint64:
                                    result.Append(new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        HtfText.BiggestFieldWidthAllowed : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.int8:
                                    result.Append(new IntElement(mMetadata, (mBitWidth == 0) ?
                                        8 : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.int16:
                                    result.Append(new IntElement(mMetadata, (mBitWidth == 0) ?
                                        16 : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.int32:
                                    result.Append(new IntElement(mMetadata, (mBitWidth == 0) ?
                                        32 : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.int64:
                                    result.Append(new IntElement(mMetadata, (mBitWidth == 0) ?
                                        HtfText.BiggestFieldWidthAllowed : mBitWidth).Serialize(element, commentStyle));
                                    break;

                                case SimpleElementTypes.unknown:
                                    // do nothing
                                    break;
                            }
                            // Items are separated by a comma, a space and a line continuation, so
                            // each item after the first starts on a new line.
                            if (index < count - 1)
                            {
                                result.Append(HtfText.comma);
                                result.Append(HtfText.space);
                                result.Append(LineContinuation());
                            }
                        }
                        if (isArray)
                        {
                            mIndentLevel--;
                            result.Append(LineContinuation());
                            result.Append(ComplexClose());
                        }
                        text = result.ToString();
                        break;
                }

                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                bool ok = false;

                try
                {
                    // Block comments, such as the range and field-name comments Serialize writes,
                    // are removed before the leaf is parsed.
                    RemoveBlockComments(ref text);
                    text = text.Trim();

                    switch (mMetadata.MetadataType)
                    {
                        case MetadataTypes.Structure:
                            ok = new StructureElement(mMetadata).Deserialize(text, out value);
                            break;

                        case MetadataTypes.Enum:
                            ok = new EnumElement(mMetadata).Deserialize(text, out value);
                            break;

                        case MetadataTypes.Simple:
                            switch (mMetadata.SimpleType)
                            {
                                case SimpleElementTypes.String:
                                    ok = new StringElement(mMetadata).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.uint8:
                                    ok = new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        8 :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.uint16:
                                    ok = new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        16 :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.uint32:
                                    ok = new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        32 :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.uint64:
                                    ok = new UIntElement(mMetadata, (mBitWidth == 0) ?
                                        HtfText.BiggestFieldWidthAllowed :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.int8:
                                    ok = new IntElement(mMetadata, (mBitWidth == 0) ?
                                        8 :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.int16:
                                    ok = new IntElement(mMetadata, (mBitWidth == 0) ?
                                        16 :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.int32:
                                    ok = new IntElement(mMetadata, (mBitWidth == 0) ?
                                        32 :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                case SimpleElementTypes.int64:
                                    ok = new IntElement(mMetadata, (mBitWidth == 0) ?
                                        HtfText.BiggestFieldWidthAllowed :
                                        mBitWidth).Deserialize(text, out value);
                                    break;

                                // This branch and the outer default report an unsupported type
                                // through an Exception in the value, with ok left false.
                                default:
                                    value = new KeyValuePair<string, object>(
                                        mMetadata.Name,
                                        new Exception(string.Format(
                                            CultureInfo.InvariantCulture,
                                            "Unexpected ElementType{0} in MetadataType.Simple",
                                            mMetadata.SimpleType
                                        ))
                                    );
                                    break;
                            }
                            break;

                        default:
                            value = new KeyValuePair<string, object>(
                                mMetadata.Name,
                                new Exception(string.Format(
                                    CultureInfo.InvariantCulture,
                                    "Unexpected ElementType{0} in MetadataType.Simple",
                                    mMetadata.SimpleType
                                ))
                            );
                            break;
                    }
                }
                catch (Exception problem)
                {
                    // Any exception thrown by the parsers becomes the value, and ok stays false,
                    // so the caller sees a failed field instead of an exception.
                    MessageHandler.DebugBasic("Exception", problem);
                    value = new KeyValuePair<string, object>(mMetadata.Name, problem);
                }

                MessageHandler.DebugExit(ok);
                return ok;
            }


            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();
                    // The default is the name with a null value, kept for unknown simple types and
                    // other metadata types. Empty values do not depend on width, so the integer
                    // elements are built with the one-argument constructors.
                    KeyValuePair<string, object> value = new KeyValuePair<string, object>(
                        mMetadata.Name, null);
                    switch (mMetadata.MetadataType)
                    {
                        case MetadataTypes.Structure:
                            value = new StructureElement(mMetadata).Empty;
                            break;

                        case MetadataTypes.Enum:
                            value = new EnumElement(mMetadata).Empty;
                            break;

                        case MetadataTypes.Simple:
                            switch (mMetadata.SimpleType)
                            {
                                case SimpleElementTypes.unknown:
                                    break;

                                case SimpleElementTypes.String:
                                    value = new StringElement(mMetadata).Empty;
                                    break;

                                case SimpleElementTypes.uint8:
                                case SimpleElementTypes.uint16:
                                case SimpleElementTypes.uint32:
                                case SimpleElementTypes.uint64:
                                    value = new UIntElement(mMetadata).Empty;
                                    break;

                                case SimpleElementTypes.int8:
                                case SimpleElementTypes.int16:
                                case SimpleElementTypes.int32:
                                case SimpleElementTypes.int64:
                                    value = new IntElement(mMetadata).Empty;
                                    break;
                            }
                            break;
                    }
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement methods


            /// <summary>
            /// Create an instance of the SimpleElement class.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            /// <param name="bitWidth">
            /// Integer<br />
            /// The size in bits required for this element.
            /// </param>
            public SimpleElement(Metadata metadata, int bitWidth) :
                base(metadata)
            {
                MessageHandler.DebugEntry();
                mBitWidth = bitWidth;
                MessageHandler.DebugExit();
            }


            /// <summary>
            /// My default constructor.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public SimpleElement(Metadata metadata) :
                this(metadata, 0)
            { }

        }//--- SimpleElement class


        /// <summary>
        /// Element class for array elements
        /// </summary>
        private sealed class ArrayElement : BaseElement
        {

            #region Private methods

            /// <summary>
            /// Formats one array item. Simple and enum items start on a new line when asked or when
            /// any comment style is set, then get a space, and go to SimpleElement with this
            /// array's metadata; an item value that is not an object[] is written by SimpleElement
            /// as a single value. Structure items go to StructureElement without extra spacing.
            /// </summary>
            private string Format(KeyValuePair<string, object> value,
                CommentStyles commentStyle, bool forceNewLine)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result = new System.Text.StringBuilder();
                switch (mMetadata.MetadataType)
                {
                    case MetadataTypes.Simple:
                    case MetadataTypes.Enum:
                        if (forceNewLine || (int)commentStyle != 0)
                        {
                            result.Append(LineContinuation());
                        }
                        result.Append(space);
                        result.Append(new SimpleElement(mMetadata).Serialize(value, commentStyle));
                        break;

                    case MetadataTypes.Structure:
                        result.Append(new StructureElement(mMetadata).Serialize(value, commentStyle));
                        break;

                    default:
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Invalid MetadataType\n{0}", mMetadata.MetadataType);
                        break;
                }

                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }

            #endregion Private methods


            #region Implementation of BaseElement methods

            internal override string Serialize(KeyValuePair<string, object> value,
                                               CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();
                // A null value writes Max(1, ArrayMinLength) placeholders, so a zero minimum still
                // writes one; commas follow all but the last of the ArrayMinLength items.
                result.Append(ComplexOpen());

                if (value.Value == null)
                {
                    for (int index = 0; index < Math.Max(1, mMetadata.ArrayMinLength); index++)
                    {
                        result.Append(Format(value, commentStyle, false));
                        if (index < mMetadata.ArrayMinLength - 1)
                        {
                            result.Append(HtfText.comma);
                            result.Append(HtfText.space);
                        }
                    }
                }
                else
                {
                    object[] valueArray = (object[])value.Value;
                    for (int index = 0; index < valueArray.Length; index++)
                    {
                        KeyValuePair<string, object> arrayItem = (KeyValuePair<string, object>)
                            valueArray[index];
                        // index % 8 == 0 forces a line break before items 0, 8, 16 and so on, so
                        // ten items without comments are written on two lines of eight and two.
                        result.Append(Format(arrayItem, commentStyle, ((index % 8) == 0)));
                        if (index < valueArray.Length - 1)
                        {
                            result.Append(HtfText.comma);
                            result.Append(HtfText.space);
                        }
                    }
                }

                result.Append(ComplexClose());

                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                bool ok = true;
                // Braces are required. Outer-level elements are taken one at a time through
                // GetNextElement, and the element from the final call, when it returns false, is
                // still parsed; { 1, 2, 3 } gives three items. A failed item is still added and
                // clears ok.
                if (RemoveComplexBraces(ref text))
                {
                    List<object> arrayValues =
                        new List<object>();
                    bool done = false;
                    do
                    {
                        string arrayText;
                        done = !GetNextElement(mMetadata, ref text, out arrayText);
                        switch (mMetadata.MetadataType)
                        {
                            case MetadataTypes.Simple:
                            case MetadataTypes.Enum:
                                KeyValuePair<string, object> item;
                                ok &= new SimpleElement(mMetadata).Deserialize(arrayText, out item);
                                arrayValues.Add(item);
                                break;

                            case MetadataTypes.Structure:
                                ok &= new StructureElement(mMetadata).Deserialize(arrayText, out item);
                                arrayValues.Add(item);
                                break;

                            default:
                                MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                    "Invalid MetadataType\n{0}", mMetadata.MetadataType);
                                break;
                        }
                        // GetNextElement leaves the separating comma at the head of the text; it
                        // is dropped here before the next call.
                        text = text.Trim().TrimStart(comma.ToCharArray()).Trim();
                    }
                    while (!done);
                    // The result is an object[] of boxed KeyValuePair items, the shape
                    // ArrayElement.Serialize and SimpleElement.Serialize read.
                    value = new KeyValuePair<string, object>(mMetadata.Name, arrayValues.ToArray());
                }
                else
                {
                    // Without outer braces the value carries an Exception describing the text.
                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                        "Invalid array format\n{0}", text);
                    value = new KeyValuePair<string, object>(mMetadata.Name,
                        new Exception(string.Format(CultureInfo.InvariantCulture,
                            "Invalid array format\n{0}", text))
                    );
                }

                MessageHandler.DebugExit(ok);
                return ok;
            }


            /// <summary>
            /// The empty value is one element's empty value from SimpleElement or StructureElement,
            /// not an array.
            /// </summary>
            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();

                    KeyValuePair<string, object> value =
                        new KeyValuePair<string, object>(mMetadata.Name, null);
                    switch (mMetadata.MetadataType)
                    {
                        case MetadataTypes.Simple:
                        case MetadataTypes.Enum:
                            value = new SimpleElement(mMetadata).Empty;
                            break;

                        case MetadataTypes.Structure:
                            value = new StructureElement(mMetadata).Empty;
                            break;

                        default:
                            MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                "Invalid MetadataType\n{0}", mMetadata.MetadataType);
                            break;
                    }
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement methods


            /// <summary>
            /// Create an instance of the ArrayElement class.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public ArrayElement(Metadata metadata) :
                base(metadata)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugExit();
            }

        }//--- ArrayElement class


        /// <summary>
        /// Element class for structure elements
        /// </summary>
        private sealed class StructureElement : BaseElement
        {

            #region Implementation of BaseElement abstract methods

            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();
                // A byte[] value means the structure is held as raw octets, so it is written
                // through StringElement in the metadata's string format instead of field by field.
                if ((value.Value != null) && (typeof(byte[]) == value.Value.GetType()))
                {
                    result.Append(new StringElement(mMetadata).Serialize(value, commentStyle));
                }
                else
                {
                    result.Append(ComplexOpen());

                    // With FieldNames set, the structure's name follows the opening brace as a
                    // block comment.
                    if ((commentStyle & CommentStyles.FieldNames) != 0)
                    {
                        result.Append(space);
                        result.Append(openingComment);
                        result.Append(space);
                        result.Append(mMetadata.Name);
                        result.Append(space);
                        result.Append(closingComment);
                    }

                    // Fields are written in StructFields order. A non-null value must be a
                    // Dictionary with an entry under each field name, since a missing key makes
                    // the indexer throw KeyNotFoundException; a null value writes placeholders for
                    // every field.
                    if (mMetadata.Details.StructFields != null)
                    {
                        Dictionary<string, object> valueDictionary =
                            (Dictionary<string, object>)value.Value;

                        for (int index = 0; index < mMetadata.Details.StructFields.Count;
                                index++)
                        {
                            StructField structField = mMetadata.Details.StructFields[index];
                            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                                "Serializing field '{0}'", structField.MetaData.Name);

                            switch (structField.MetaData.MetadataType)
                            {
                                case MetadataTypes.Simple:
                                case MetadataTypes.Enum:
                                    // Only the first field starts a new line here; later fields
                                    // rely on the continuation added after the previous field when
                                    // comments are on.
                                    if (index == 0)
                                    {
                                        result.Append(LineContinuation());
                                    }
                                    result.Append(space);
                                    object itemValue = (valueDictionary == null) ? null :
                                        valueDictionary[structField.MetaData.Name];
                                    KeyValuePair<string, object> item =
                                        new KeyValuePair<string, object>(
                                            structField.MetaData.Name,
                                            itemValue);
                                    // An array field with an object[] value gets a braced array;
                                    // anything else, including null, goes to SimpleElement with
                                    // the field's ElemBitWidth.
                                    if (structField.MetaData.IsArray && (null != itemValue) &&
                                            (typeof(object[]) == itemValue.GetType()))
                                    {
                                        result.Append(new ArrayElement(structField.MetaData).
                                            Serialize(item, commentStyle));
                                    }
                                    else
                                    {
                                        result.Append(new SimpleElement(structField.MetaData,
                                            structField.ElemBitWidth).Serialize(item, commentStyle));
                                    }
                                    // A comma follows every field but the last, which gets a space
                                    // before the closing brace.
                                    if (index < mMetadata.Details.StructFields.Count - 1)
                                    {
                                        result.Append(comma);
                                    }
                                    else
                                    {
                                        result.Append(space);
                                    }

                                    if ((commentStyle & CommentStyles.FieldNames) != 0)
                                    {
                                        result.Append(space);
                                        result.Append(openingComment);
                                        result.Append(space);
                                        result.Append(structField.MetaData.Name);
                                        result.Append(space);
                                        result.Append(closingComment);
                                        result.Append(space);
                                    }

                                    // Line breaks between fields are only added when some comment
                                    // style is set, so plain output keeps simple fields on one
                                    // line.
                                    if (((int)commentStyle != 0) &&
                                        (index < mMetadata.Details.StructFields.Count - 1))
                                    {
                                        result.Append(LineContinuation());
                                    }
                                    break;

                                case MetadataTypes.Structure:
                                  // A structure field is written once, or for an array field as a
                                  // braced list of sub-structures whose count comes from the bit
                                  // layout.
                                  int numberOfSubStructs = 1;
                                    if (structField.MetaData.IsArray)
                                    {
                                        // The element size is the highest bit end, ElemLsbBitPos +
                                        // ElemBitWidth, among the sub-fields, and at least 8.
                                        // Example: sub-fields at bit 0 width 4 and bit 4 width 12
                                        // give 16, so a field ElemBitWidth of 64 holds 64 / 16 = 4
                                        // sub-structures; integer division drops any remainder.
                                        int octet = 8;
                                        foreach (StructField subStructField in
                                            structField.MetaData.Details.StructFields)
                                        {
                                            int availableOctetLimit = subStructField.ElemLsbBitPos +
                                                subStructField.ElemBitWidth;
                                            if (availableOctetLimit > octet)
                                            {
                                                octet = availableOctetLimit;
                                            }
                                        }
                                        numberOfSubStructs =
                                            structField.ElemBitWidth / octet;
                                        result.Append(ComplexOpen());
                                        result.Append(space);
                                        result.Append(LineContinuation());
                                    }
                                    for (int count = 0; count < numberOfSubStructs; count++)
                                    {
                                        if (count > 0)
                                        {
                                            result.Append(comma);
                                            result.Append(space);
                                        }
                                        // For array fields the count-th object[] item is taken and
                                        // unwrapped if it is a KeyValuePair; positions past the
                                        // end get null and print placeholders. The resulting value
                                        // must be a Dictionary or null for the cast below.
                                        object subStructItemValue =
                                            (valueDictionary == null) ? null :
                                            valueDictionary[structField.MetaData.Name];
                                        if (structField.MetaData.IsArray &&
                                            (null != subStructItemValue) &&
                                            (typeof(object[]) == subStructItemValue.GetType()))
                                        {
                                            if (count < ((object[])subStructItemValue).Length)
                                            {
                                                subStructItemValue = ((object[])
                                                    subStructItemValue)[count];
                                                if (typeof(KeyValuePair<string, object>) ==
                                                        subStructItemValue.GetType())
                                                {
                                                    subStructItemValue =
                                                        ((KeyValuePair<string, object>)
                                                        subStructItemValue).Value;
                                                }
                                            }
                                            else
                                            {
                                                subStructItemValue = null;
                                            }
                                        }
                                        Dictionary<string, object> subStructItemValueDictionary =
                                            (Dictionary<string, object>)subStructItemValue;
                                        result.Append(new StructureElement(structField.MetaData).
                                            Serialize(new KeyValuePair<string, object>(
                                            structField.MetaData.Name,
                                            subStructItemValueDictionary),
                                            commentStyle));
                                    }
                                    if (structField.MetaData.IsArray)
                                    {
                                        result.Append(ComplexClose());
                                    }
                                    if (index < mMetadata.Details.StructFields.Count - 1)
                                    {
                                        result.Append(comma);
                                    }
                                    // A continuation follows unless the next field is itself a
                                    // structure, whose ComplexOpen begins with a continuation of
                                    // its own.
                                    if ((index < (mMetadata.Details.StructFields.Count - 1)) &&
                                        (mMetadata.Details.StructFields[index + 1].
                                            MetaData.MetadataType !=
                                            MetadataTypes.Structure))
                                    {
                                        result.Append(LineContinuation());
                                    }
                                    break;

                                default:
                                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                        "Invalid MetadataType\n{0}",
                                        structField.MetaData.MetadataType);
                                    break;
                            }
                        }
                    }
                    else
                    {
                        MessageHandler.DebugBasic(
                            "Invalid structure metadata - no struct fields");
                    }
                    result.Append(ComplexClose());
                }

                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "Parsing {0} from\n'{1}'", mMetadata.Name, text);

                bool ok = true;
                // With braces, each field in StructFields order takes the next outer-level
                // element. The field's Element carries its ElemBitWidth and can read a raw % form,
                // so widths and raw values work per field. Fields left over when the text runs out
                // get empty element text.
                if (RemoveComplexBraces(ref text))
                {
                    if (mMetadata.Details.StructFields != null)
                    {
                        Dictionary<string, object> structFieldValues =
                            new Dictionary<string, object>();

                        foreach (StructField structField in mMetadata.Details.StructFields)
                        {
                            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                                "Parsing field '{0}'", structField.MetaData.Name);
                            KeyValuePair<string, object> item;
                            switch (structField.MetaData.MetadataType)
                            {
                                case MetadataTypes.Simple:
                                case MetadataTypes.Enum:
                                case MetadataTypes.Structure:
                                    string fieldText;
                                    // The number of fields, not the return value of
                                    // GetNextElement, decides how many elements are taken.
                                    GetNextElement(mMetadata, ref text, out fieldText);
                                    ok &= new Element(structField).Deserialize(fieldText, out item);
                                    // Dictionary.Add throws ArgumentException on a repeated name,
                                    // so field names within one structure must be unique.
                                    structFieldValues.Add(structField.MetaData.Name,
                                        item.Value);
                                    break;

                                default:
                                    MessageHandler.DebugBasicFormat(
                                        CultureInfo.InvariantCulture,
                                        "Invalid MetadataType\n{0}",
                                        structField.MetaData.MetadataType);
                                    break;
                            }
                            // The separating comma left by GetNextElement is dropped before the
                            // next field.
                            text = text.Trim().TrimStart(comma.ToCharArray()).Trim();
                        }
                        value = new KeyValuePair<string, object>(mMetadata.Name, structFieldValues);
                    }
                    else
                    {
                        MessageHandler.DebugBasic("Invalid structure metadata - no struct fields");
                        value = new KeyValuePair<string, object>(mMetadata.Name,
                            new Exception("Invalid structure metadata - no struct fields")
                        );
                    }
                }
                else
                {
                    // Without braces, one bracketed raw octet group is accepted as the whole
                    // structure and returned as a byte[], the form handled by Serialize's byte[]
                    // branch; a log line records it.
                    byte[] octets;
                    if (ParseRawmodeOctetString(ref text, out octets))
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Found octet-string when structure format was expected for {0}\n",
                            mMetadata.Name);
                        value = new KeyValuePair<string, object>(mMetadata.Name, octets);
                    }
                    else
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Invalid structure format\n{0}", text);
                        value = new KeyValuePair<string, object>(mMetadata.Name,
                            new Exception(string.Format(CultureInfo.InvariantCulture,
                                "Invalid structure format\n{0}", text))
                        );
                    }
                }
                MessageHandler.DebugExit(ok);
                return ok;
            }


            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();

                    KeyValuePair<string, object> value;
                    if (mMetadata.Details.StructFields != null)
                    {
                        Dictionary<string, object> structFieldValues =
                            new Dictionary<string, object>();

                        foreach (StructField structField in mMetadata.Details.StructFields)
                        {
                            KeyValuePair<string, object> item;
                            switch (structField.MetaData.MetadataType)
                            {
                                case MetadataTypes.Simple:
                                case MetadataTypes.Enum:
                                    // Simple and enum array fields get a list of empty items; the
                                    // item size comes from SimpleType: 8, 32 or 64 bits, and 16
                                    // for every other type. Example: uint8 with ElemBitWidth 48
                                    // gives 6 items, and a width of 0 gives 1.
                                    if (structField.MetaData.IsArray)
                                    {
                                        int numberOfSubStructs = 1;
                                        int octet = 16;
                                        switch (structField.MetaData.SimpleType)
                                        {
                                            case SimpleElementTypes.int8:
                                            case SimpleElementTypes.uint8:
                                                octet = 8;
                                                break;

                                            case SimpleElementTypes.int32:
                                            case SimpleElementTypes.uint32:
                                                octet = 32;
                                                break;

                                            case SimpleElementTypes.int64:
                                            case SimpleElementTypes.uint64:
                                                octet = HtfText.BiggestFieldWidthAllowed;
                                                break;

                                            default:
                                                break;
                                        }
                                        if (structField.ElemBitWidth > 0)
                                        {
                                            numberOfSubStructs = structField.ElemBitWidth / octet;
                                        }

                                        List<object> items = new List<object>();
                                        for (int count = 0; count < numberOfSubStructs; count++)
                                        {
                                            // Each item comes from an Element for the field, which
                                            // for array metadata returns one element's empty pair,
                                            // so the object[] holds boxed KeyValuePair items like
                                            // the result of ArrayElement.Deserialize.
                                            items.Add(new Element(structField).Empty);
                                        }
                                        item = new KeyValuePair<string, object>(structField.MetaData.Name,
                                            items.ToArray());
                                    }
                                    else
                                    {
                                        item = new Element(structField).Empty;
                                    }

                                    structFieldValues.Add(structField.MetaData.Name,
                                        item.Value);
                                    break;

                                case MetadataTypes.Structure:
                                    // Structure arrays use the same size rule as Serialize: the
                                    // highest sub-field bit end, at least 8, divides the field
                                    // width.
                                    if (structField.MetaData.IsArray)
                                    {
                                        int numberOfSubStructs = 1;
                                        int octet = 8;
                                        foreach (StructField subStructField in
                                           structField.MetaData.Details.StructFields)
                                        {
                                            int availableOctetLimit = subStructField.ElemLsbBitPos +
                                                subStructField.ElemBitWidth;
                                            if (availableOctetLimit > octet)
                                            {
                                                octet = availableOctetLimit;
                                            }
                                        }
                                        numberOfSubStructs =
                                            structField.ElemBitWidth / octet;
                                        List<object> items = new List<object>();
                                        for (int count = 0; count < numberOfSubStructs; count++)
                                        {
                                            items.Add(new Element(structField).Empty);
                                        }
                                        item = new KeyValuePair<string, object>(structField.MetaData.Name,
                                            items.ToArray());
                                    }
                                    else
                                    {
                                        item = new Element(structField).Empty;
                                    }

                                    // Only the value part of each pair is stored, keyed by field
                                    // name, giving the same Dictionary shape Deserialize builds.
                                    structFieldValues.Add(structField.MetaData.Name,
                                        item.Value);
                                    break;

                                default:
                                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                        "Invalid MetadataType\n{0}",
                                        structField.MetaData.MetadataType);
                                    break;
                            }
                        }
                        value = new KeyValuePair<string, object>(mMetadata.Name, structFieldValues);
                    }
                    else
                    {
                        MessageHandler.DebugBasic("Invalid structure metadata - no struct fields");
                        value = new KeyValuePair<string, object>(mMetadata.Name,
                            new Exception("Invalid structure metadata - no struct fields")
                        );
                    }

                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement abstract methods


            /// <summary>
            /// Create an instance of the StructureElement class.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public StructureElement(Metadata metadata) :
                base(metadata)
            { }

        }//--- StructureElement class


        /// <summary>
        /// Element class for all elements (simple, enum, array, structure).
        /// </summary>
        private sealed class Element : BaseElement
        {

            #region Member data declarations

            /// <summary>
            /// Width from the StructField constructor; 0 when built from plain metadata.
            /// </summary>
            private readonly int mBitWidth;

            #endregion Member data declarations


            #region Implementation of BaseElement abstract methods

            internal override string Serialize(KeyValuePair<string, object> value,
                CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();

                // Raw mode is chosen when any of these holds: the metadata is RawData; a non-array
                // gets an object[]; a non-array structure gets something other than a Dictionary;
                // an array structure gets an object[] whose first item is a pair holding something
                // other than a Dictionary; or an array gets anything but an object[].
                bool alreadyRaw = mMetadata.MetadataType == MetadataTypes.RawData;
                bool octetsTransmitted = (value.Value != null) && (!mMetadata.IsArray) &&
                    (typeof(object[]) == value.Value.GetType());
                bool rawUints = (value.Value != null) && (!mMetadata.IsArray) &&
                    (mMetadata.MetadataType == MetadataTypes.Structure) &&
                    (typeof(Dictionary<string, object>) != value.Value.GetType());
                bool rawUintsArray = (value.Value != null) && (mMetadata.IsArray) &&
                    (mMetadata.MetadataType == MetadataTypes.Structure) &&
                    (typeof(object[]) == value.Value.GetType()) &&
                    (((object[])value.Value).Length > 0) &&
                    (typeof(KeyValuePair<string, object>) == ((object[])value.Value)[0].
                        GetType()) && (typeof(Dictionary<string, object>) !=
                            ((KeyValuePair<string, object>)((object[])value.Value)[0]).Value.
                                GetType());
                bool rawUintsScalar = (value.Value != null) && (mMetadata.IsArray) &&
                    (typeof(object[]) != value.Value.GetType());
                if (alreadyRaw ||
                    octetsTransmitted || rawUints || rawUintsArray || rawUintsScalar)
                {
                    // Raw output is wrapped in %. A byte[] goes through StringElement, by default
                    // as [ 0A 1B ]; pairs inside an object[], or a single boxed pair, are written
                    // as byte groups or as 16-bit numbers, each followed by a space. Items that
                    // are not pairs, and values of other types, add nothing between the markers.
                    result.Append(HtfText.rawModeMarker);
                    if (null != value.Value)
                    {
                        if (typeof(byte[]) == value.Value.GetType())
                        {
                            result.Append(new StringElement(mMetadata).
                                Serialize(value,
                                    CommentStyles.None));
                        }
                        else if (typeof(object[]) == value.Value.GetType())
                        {
                            result.Append(space);
                            foreach (object item in (object[])value.Value)
                            {
                                if (typeof(KeyValuePair<string, object>) == item.GetType())
                                {
                                    if (typeof(byte[]) ==
                                            ((KeyValuePair<string, object>)item).Value.GetType())
                                    {
                                        result.Append(new StringElement(mMetadata).Serialize(
                                            (KeyValuePair<string, object>)item,
                                            CommentStyles.None));
                                    }
                                    else
                                    {
                                        // The fixed width 16 gives four hex digits masked to the
                                        // low 16 bits, so 0x12 prints 0x0012 and 0x12345 prints
                                        // 0x2345, unless Format selects decimal. Two pairs holding
                                        // 0x12 and 0x3456 give % 0x0012 0x3456 %.
                                        result.Append(new UIntElement(mMetadata, 16).
                                            Serialize((KeyValuePair<string, object>)item,
                                            CommentStyles.None));
                                    }
                                    result.Append(space);
                                }
                            }
                        }
                        else if (typeof(KeyValuePair<string, object>) == value.Value.GetType())
                        {
                            result.Append(space);
                            if (typeof(byte[]) ==
                                ((KeyValuePair<string, object>)value.Value).Value.GetType())
                            {
                                result.Append(new StringElement(mMetadata).Serialize(
                                    (KeyValuePair<string, object>)value.Value,
                                    CommentStyles.None));
                            }
                            else
                            {
                                result.Append(new UIntElement(mMetadata, 16).Serialize(
                                    (KeyValuePair<string, object>)value.Value,
                                    CommentStyles.None));
                            }
                            result.Append(space);
                        }
                    }
                    result.Append(HtfText.rawModeMarker);
                }
                else if (mMetadata.IsArray)
                {
                    // Non-raw arrays go to ArrayElement; single values keep this element's width
                    // through SimpleElement.
                    result.Append(new ArrayElement(mMetadata).Serialize(value, commentStyle));
                }
                else
                {
                    switch (mMetadata.MetadataType)
                    {
                        case MetadataTypes.Simple:
                        case MetadataTypes.Enum:
                            result.Append(new SimpleElement(mMetadata, mBitWidth).
                                Serialize(value, commentStyle));
                            break;

                        case MetadataTypes.Structure:
                            result.Append(new StructureElement(mMetadata).
                                Serialize(value, commentStyle));
                            break;

                        default:
                            MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                "Invalid MetadataType\n{0}", mMetadata.MetadataType);
                            break;
                    }
                }

                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text,
                out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();

                bool ok = false;
                // A leading % marks raw text; anything else is parsed as an array or a single
                // value, following the same split as Serialize.
                if (text.StartsWith(HtfText.rawModeMarker,
                        StringComparison.OrdinalIgnoreCase))
                {
                    object octets = null;
                    text = text.Substring(1).Trim();
                    // Bracket form: octet groups are read while each parse succeeds and the rest
                    // starts with '['. One group becomes a single boxed pair and several an
                    // object[] of pairs, the two shapes Serialize writes back. The closing % is
                    // left unread.
                    if (text.StartsWith(openingBracket,
                            StringComparison.OrdinalIgnoreCase))
                    {
                        List<object> arrayItems =
                            new List<object>();
                        bool arrayOk = true;
                        do
                        {
                            byte[] arrayItem;
                            arrayOk &= ParseRawmodeOctetString(ref text,
                                out arrayItem);
                            if (arrayOk)
                            {
                                arrayItems.Add(new KeyValuePair<string, object>(
                                    mMetadata.Name, arrayItem));
                            }
                        }
                        while (arrayOk && text.StartsWith(openingBracket,
                            StringComparison.OrdinalIgnoreCase));
                        if (arrayItems.Count == 1)
                        {
                            ok = true;
                            octets = arrayItems[0];
                        }
                        else if (arrayItems.Count > 1)
                        {
                            ok = true;
                            octets = arrayItems.ToArray();
                        }
                        else
                        {
                            // No group was parsed, so ok stays false and the value is null.
                            MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                "no raw octets in octet string content\n");
                        }
                    }
                    else
                    {
                        // Number form: the closing % must come after at least one character, so %%
                        // gives no content.
                        int endRawModeMarker = text.IndexOf(
                            HtfText.rawModeMarker, 0,
                            StringComparison.OrdinalIgnoreCase);
                        if (endRawModeMarker > 0)
                        {
                            // The text up to the closing "%" is taken and trimmed, so a space
                            // before it is optional. Example: "0x12 0x34 %" gives end index 10 and text
                            // "0x12 0x34", so two items are returned as an object[].
                            string[] octetTexts = text.Substring(0, endRawModeMarker).
                                Trim().Split(new char[] { ' ' },
                                    StringSplitOptions.RemoveEmptyEntries);
                            List<object> arrayItems =
                                new List<object>();
                            bool arrayOk = true;
                            for (int index = 0; index < octetTexts.Length; index++)
                            {
                                KeyValuePair<string, object> arrayOctet;
                                // Each token is read by a 64-bit UIntElement, so hex with 0x,
                                // decimal and a trailing U are all accepted. A failed token is
                                // still added but clears arrayOk, which makes the whole raw value
                                // fail.
                                arrayOk &= new UIntElement(mMetadata,
                                    HtfText.BiggestFieldWidthAllowed).
                                        Deserialize(octetTexts[index], out arrayOctet);
                                arrayItems.Add(arrayOctet);
                            }
                            if (arrayOk)
                            {
                                if (octetTexts.Length == 1)
                                {
                                    ok = true;
                                    octets = arrayItems[0];
                                }
                                else if (octetTexts.Length > 1)
                                {
                                    ok = true;
                                    octets = arrayItems.ToArray();
                                }
                                else
                                {
                                    MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                        "no raw integer content\n{0}", text);
                                }
                            }
                            else
                            {
                                MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                    "Invalid raw integer content\n{0}", text);
                            }
                        }
                        else
                        {
                            MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                                "no raw integer content\n{0}", text);
                        }
                    }
                    // The pair always carries the name; its value is null when nothing was
                    // accepted.
                    value = new KeyValuePair<string, object>(mMetadata.Name, octets);
                }
                else if (mMetadata.IsArray)
                {
                    ok = new ArrayElement(mMetadata).Deserialize(text,
                        out value);
                }
                else
                {
                    ok = new SimpleElement(mMetadata, mBitWidth).Deserialize(
                        text, out value);
                }

                MessageHandler.DebugExit(ok);
                return ok;
            }


            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();

                    KeyValuePair<string, object> value;
                    // Empty follows the same array-or-single split as Deserialize, without a raw
                    // case.
                    if (mMetadata.IsArray)
                    {
                        value = new ArrayElement(mMetadata).Empty;
                    }
                    else
                    {
                        value = new SimpleElement(mMetadata).Empty;
                    }
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement abstract methods


            /// <summary>
            /// Create an instance of an Element class using the supplied Metadata.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// PS metadata for this element
            /// </param>
            public Element(Metadata metadata) :
                base(metadata)
            {
                MessageHandler.DebugEntry();
                mBitWidth = 0;
                MessageHandler.DebugExit();
            }


            /// <summary>
            /// Create an instance of a Element class using the supplied StructField.
            /// Introduced to preserve the mBitWidth variable.
            /// </summary>
            /// <param name="structField">
            /// StructField<br />
            /// PS structure metadata for this element.
            /// </param>
            public Element(StructField structField) :
                base(structField.MetaData)
            {
                MessageHandler.DebugEntry();
                // Keeping ElemBitWidth lets a structure field override the default integer width
                // of its type.
                mBitWidth = structField.ElemBitWidth;
                MessageHandler.DebugExit();
            }

        }//--- Element class


        /// <summary>
        /// Element class for key ID.
        /// </summary>
        private sealed class KeyID : BaseElement
        {

            #region Implementation of BaseElement methods

            internal override string Serialize(KeyValuePair<string, object> value, CommentStyles commentStyle)
            {
                MessageHandler.DebugEntry();

                System.Text.StringBuilder result =
                    new System.Text.StringBuilder();

                // Writes the parameter head: a blank line, a # comment with the label, then 'name
                // = '. Label Speed and name SPEED give \n# Speed\nSPEED = .
                result.Append(newLine);
                result.Append(string.Format(CultureInfo.InvariantCulture,
                        "{0} {1}{2}", lineComment, mMetadata.Label, newLine));
                result.Append(string.Format(CultureInfo.InvariantCulture,
                    "{0} = ", mMetadata.Name));

                string text = result.ToString();
                MessageHandler.DebugExit(text);
                return text;
            }


            internal override bool Deserialize(string text, out KeyValuePair<string, object> value)
            {
                MessageHandler.DebugEntry();
                // Reading is done by Validate; this override returns false with a default pair for
                // any input.
                value = new KeyValuePair<string, object>();
                MessageHandler.DebugExit(false);
                return false;
            }


            internal bool Validate(ref string parserText)
            {
                MessageHandler.DebugEntry();
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "parserText:\n'{0}'", parserText);

                bool ok = false;

                // The key is the text before the first '='; an '=' at index 0 or no '=' at all
                // fails without changing parserText.
                int equals = parserText.IndexOf("=", 0, StringComparison.OrdinalIgnoreCase);
                if (equals > 0)
                {
                    string metadataText = parserText.Substring(0, equals).Trim();

                    // Only the part before the first '.' is compared, so 1234.0 = 5 is checked as
                    // 1234.
                    int dot = metadataText.IndexOf(".", 0, StringComparison.OrdinalIgnoreCase);
                    if (dot > 0)
                    {
                        metadataText = metadataText.Substring(0, dot).Trim();
                    }

                    // parserText is cut to the value text as soon as an '=' is found, whether or
                    // not the key matches.
                    parserText = parserText.Substring(equals + 1).Trim();

                    int expectedPsid = 0;
                    // A key that starts with a digit and parses as an int is compared with Psid;
                    // anything else, including a digit-led key that does not parse, is compared
                    // with Name ignoring case, so SPEED = 5 matches the name speed.
                    if ((metadataText.Length > 0) && char.IsNumber(metadataText, 0) && int.TryParse(
                        metadataText, out expectedPsid))
                    {
                        ok = (mMetadata.Psid == expectedPsid);
                    }
                    else
                    {
                        ok =
                            (string.Compare(mMetadata.Name, metadataText, StringComparison.OrdinalIgnoreCase) == 0);
                    }

                    if (ok)
                    {
                        MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                            "Matched {0} to metadata PSID {1}'", metadataText, mMetadata.Psid);
                    }
                    else
                    {
                        MessageHandler.DebugBasicFormat(CultureInfo.InvariantCulture,
                            "Failed to match {0} to metadata PSID {1}'", metadataText, mMetadata.Psid);
                    }
                }
                else
                {
                    MessageHandler.DebugBasic("Failed to find '='");
                }

                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture,
                    "parserText:\n'{0}'", parserText);
                MessageHandler.DebugExit(ok);
                return ok;
            }


            internal override KeyValuePair<string, object> Empty
            {
                get
                {
                    MessageHandler.DebugEntry();
                    // The empty value is the name with a null value.
                    KeyValuePair<string, object> value = new KeyValuePair<string, object>(
                        mMetadata.Name, null);
                    MessageHandler.DebugExit(value);
                    return value;
                }
            }

            #endregion Implementation of BaseElement methods


            /// <summary>
            /// Preserve the base constructor.
            /// </summary>
            /// <param name="metadata">
            /// Metadata<br />
            /// The metadata is saved for use during all formatting.
            /// </param>
            public KeyID(Metadata metadata) :
                base(metadata)
            { }

        }//--- KeyID class  


        #endregion Implementation of intermediate elements

    } // end class HtfText

} // end TELDEDOR namespace
