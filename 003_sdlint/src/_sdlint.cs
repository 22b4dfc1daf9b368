/*
 * Checks XML manifest files against a fixed tree of element specifications and prints the warnings
 * and errors it finds to the console. Main reads option flags and passes each file to ProcessFile.
 * ParseAndVerifyManifest loads the XML and walks it with FProcessGenericNode, which matches each
 * child element to an MNA spec, parses the value with ParseAndValidate and stores it with
 * ExecAndSave into a Manifest.PS property set; nested elements become child PS objects that point
 * back through "parentPropSet". Once the tree is built, FVerifyManifest applies cross-field rules,
 * reaching solutions, files and registry keys through FVerifyPropertySet. Messages collect in one
 * CR per _sdlint instance and print as a summary, after which manifestURL links are followed
 * recursively unless -r was given.
 */
namespace sdlint
{
using System;
using ConsoleColor = global::ConsoleColor;
using System.Xml;
using System.Collections;
using System.Text.RegularExpressions;
using System.IO;


// ======================================================================================
class _sdlint
{
////////// MEMBERS ////////////
    public const string _sNamespace = "http://schemas.microsoft.com/office/xmlexpansionpacks/2003";
    /// <summary>
    /// Fallback uri used when a manifest has no uri element. Manifests with this uri may hold at
    /// most one solution and may not contain schema files.
    /// </summary>
    public const string _sOtherUrn = "http://schemas.microsoft.com/otherSolution";

    // Namespace for digitally signed data
    public const string _sUriDigSig  = "http://www.w3.org/2000/09/xmldsig#";

    /// <summary>
    /// One results container per _sdlint instance. ParseAndVerifyManifest passes it to the Manifest
    /// it creates, so parse-time and verification-time messages land in the same lists that
    /// HasErrors and the summary read.
    /// </summary>
    private CR m_cr;

    /// <summary>
    /// Collects messages in three lists. Warnings and errors are held until ReportWarnings or
    /// ReportErrors prints them, while Info also writes its message straight away. No method
    /// removes entries, so an instance keeps growing for as long as it is used.
    /// </summary>
    public class CR
    {
        // CR == Containter for Results
        private System.Collections.ArrayList m_plmsgWarnings;
        private System.Collections.ArrayList m_plmsgErrors;
        private System.Collections.ArrayList m_plmsgInfo;

        /// <summary>
        /// One recorded message with its banner text, body, optional locator and a color for each
        /// part. Because MSG is a struct, each Add boxes a copy into the ArrayList.
        /// </summary>
        private struct MSG
        {
            public string sBanner;
            public string sMessage;
            public string sLocator;  // eg; XPATH of the error for manifest parsing
            public ConsoleColor coBanner;
            public ConsoleColor coMessage;
            public ConsoleColor coLocator;
            /// <summary>
            /// The parameter order is locator, banner, text, then the colors for locator, banner
            /// and message. This differs from the field order, so callers must pass arguments in
            /// exactly this order.
            /// </summary>
            public MSG(string sLocatorIn, string sBannerIn, string s, ConsoleColor coLocatorIn, ConsoleColor coBannerIn, ConsoleColor coMessageIn)
            {
                sBanner = sBannerIn;
                coBanner = coBannerIn;
                sMessage = s;
                coMessage = coMessageIn;
                sLocator = sLocatorIn;
                coLocator = coLocatorIn;
            }

        }

        private ConsoleColor _coWarning = ConsoleColor.Green | ConsoleColor.Red | ConsoleColor.Intensified;
        private ConsoleColor _coError = ConsoleColor.Red | ConsoleColor.Intensified;
        private ConsoleColor _coInfo = ConsoleColor.White;

        // Out of band values
        private ConsoleColor _coLocator = ConsoleColor.Green;
        private ConsoleColor _coMessage = ConsoleColor.White;

        public CR()
        {
            m_plmsgWarnings = new ArrayList();
            m_plmsgErrors = new ArrayList();
            m_plmsgInfo = new ArrayList();
        }
        /// <summary>
        /// String.Format runs immediately, so braces in sFormat must match args, and literal braces
        /// have to be doubled, as FVerifyFile does with "{{ {1} }}". sLocator may be null;
        /// FVerifyManifest passes null for a missing uri, and Writeplmsg then skips the locator
        /// line.
        /// </summary>
        public void Warning(string sLocator, string sFormat, params object[] args)
        {
            string s = String.Format(sFormat, args);
            m_plmsgWarnings.Add(new MSG(sLocator, "WARNING", s, _coLocator, _coWarning, _coMessage));
        }

        public void Error(string sLocator, string sFormat, params object[] args)
        {
            string s = String.Format(sFormat, args);
            m_plmsgErrors.Add(new MSG(sLocator, "ERROR", s, _coLocator, _coError, _coMessage));
        }

        /// <summary>
        /// Info messages are stored and also printed at once, with the locator appended in braces.
        /// For example, a locator "{a.xml}/manifest/version[1]" is printed as the text followed by
        /// " {{a.xml}/manifest/version[1]}".
        /// </summary>
        public void Info(string sLocator, string sFormat, params object[] args)
        {
            string s = String.Format(sFormat, args);
            m_plmsgInfo.Add(new MSG(sLocator, "INFO", s, _coLocator, _coInfo, _coMessage));
            MsgWriter.WriteMessage("INFO", s+" {"+sLocator+"}", 10, _coInfo, _coMessage);
        }

        /// <summary>
        /// Prints the messages in the order they were added. For each one it writes the banner and
        /// text, then the locator on a second call (passing 14 instead of 10) if there is one, and
        /// then a blank line.
        /// </summary>
        private void Writeplmsg(System.Collections.ArrayList plmsg)
        {
            foreach (MSG msg in plmsg)
            {
                MsgWriter.WriteMessage(msg.sBanner, msg.sMessage, 10, msg.coBanner, msg.coMessage);
                if (msg.sLocator!=null)
                  MsgWriter.WriteMessage("", msg.sLocator, 14, msg.coBanner, msg.coLocator);
                Console.WriteLine();
            }
        }
        public void ReportWarnings() // Writes m_plmsgWarnings
        {
            Writeplmsg(m_plmsgWarnings);
        }

        public void ReportErrors() // Writes m_plmsgErrors
        {
            Writeplmsg(m_plmsgErrors);
        }

        /// <summary>
        /// True once any error has been recorded. Warnings and info messages do not count.
        /// ProcessFile checks this as well as the boolean result of ParseAndVerifyManifest.
        /// </summary>
        public bool HasErrors { get { return this.m_plmsgErrors.Count > 0; } }

    }

    /// <summary>
    /// Holds every alias given for one property set as (lcid, alias) pairs, with at most one alias
    /// per lcid. Duplicates are reported to the shared CR rather than thrown.
    /// </summary>
    public class AliasMap
    {
        /// <summary>
        /// lcid is 0 when the attribute was "*". ParseAndValidate uses -1 as a "not yet seen"
        /// marker while it reads attributes.
        /// </summary>
        public struct AMN // An alias and what language it is good for...
        {
            public int lcid;
            public string sAlias;
        }

        // An aliasMap holds the full list for a given smart tag
        private ArrayList m_plamn;
        private CR        m_cr;

        public AliasMap(CR cr)
        {
            m_cr = cr;
            m_plamn = new ArrayList();
        }

        /// <summary>
        /// Linear scan over the existing pairs. A repeated lcid keeps the first alias, logs an
        /// error and returns false. For example, adding (7, "A") and then (7, "B") leaves "A"
        /// stored and reports "B" as the duplicate.
        /// </summary>
        public bool Add(int lcid, string s, string sLocator)
        {
            foreach (AMN amn in m_plamn)
                if (amn.lcid == lcid)
                {
                    m_cr.Error(sLocator, "Alias for lcid {0} already specified as {1}; {2} is a duplicate", lcid, amn.sAlias, s);
                    return false; // already have an alias for this one..
                }

            AMN amna = new AMN();
            amna.lcid = lcid;
            amna.sAlias = s;

            m_plamn.Add(amna);

            return true;
        }

        /// <summary>
        /// Writes one "lcid: alias" line per pair, in insertion order.
        /// </summary>
        public void Print()
        {
            foreach (AMN amn in m_plamn)
              Console.WriteLine("{0}: {1}", amn.lcid, amn.sAlias);
        }
    }

    /// <summary>
    /// One node of the static schema tree built in the static constructor. It gives the expected
    /// element name and namespace, value type, storage name, whether the element is required or
    /// repeatable, and its child specs. It also carries the most recently parsed value in m_oValue
    /// from ParseAndValidate to ExecAndSave. The spec arrays are static, so that field is shared by
    /// every manifest processed in the run and is overwritten on each parse.
    /// </summary>
    public class MNA  // Manifest Node Anatomy
    {
        // Structured register - every manifest must look like this...
        public string   m_sName; // name of this node
        public string   m_sPropName;  // name of this node for storing in MP.  Used to unify all the 'register' nodes under one MP value
        /// <summary>
        /// Checked only after parsing, in FVerifyPropertySet. A missing required element is
        /// reported against the enclosing property set.
        /// </summary>
        public bool     m_fRequired;
        /// <summary>
        /// When true, PS.AddProp stores an ArrayList of MPV entries under the name. When false, a
        /// second occurrence is reported as a duplicate.
        /// </summary>
        public bool     m_fMulti;
        public MTT      m_mtt;
        public string   m_sDescription;

        /// <summary>
        /// PropSetType and ParentProps are never used in the spec tables. They only tag the
        /// bookkeeping properties "propSetType" and "parentPropSet" that FProcessGenericNode adds
        /// to each PS.
        /// </summary>
        public enum MTT : int  // Manifest Thyme Type -- what time value is held in this manifest node
        {
            String = 0,
            Integer = 1,
            Parent = 2, // Parent means the value held in the manifest node is ignored, and contains a Parent of the specified table type
            Boolean = 3,
            Double = 4, // IEEE double precision (64-bit) floating point value
            Special = 5,
            Enum = 6, // Easy - check value against a list of strings
            Spec_Alias = 7, // alias needs specialized Exec&Store
            ParentProps = 8,
            PropSetType = 9, // indicates that a new PropSetName of type "manifest" is being established.
        }

        // A spec object can also hold specs for an array on nodes ...
        public string[] m_rgsEnum;
        /// <summary>
        /// Match requires the element's namespace to equal this. Every constructor overload sets it
        /// to _sNamespace.
        /// </summary>
        public string m_sUri;

        /// <summary>
        /// Child specs for a Parent node, which FProcessGenericNode uses to recurse. It is null for
        /// leaf nodes.
        /// </summary>
        public MNA[] m_rgmnaChild;
        /// <summary>
        /// When false, a String value that still contains CR or LF after trimming is rejected.
        /// Alias text is checked whatever this flag says.
        /// </summary>
        public bool m_fAllowCRLF;

        /// <summary>
        /// Set only when ParseAndValidate succeeds and read by ExecAndSave right after it, so the
        /// two calls must run in that order on the same spec.
        /// </summary>
        private object m_oValue;

        /// <summary>
        /// FProcessGenericNode uses this as a placeholder before LookupMnaMatch. Its name is null
        /// and m_mtt is String (0), so Match on it never succeeds for an element.
        /// </summary>
        public MNA() { m_fAllowCRLF = true; }

        /// <summary>
        /// Shared by all the public overloads. Each overload fills the parameters it does not take
        /// with defaults: no enum list, no children, the standard namespace and, unless given,
        /// CR/LF allowed.
        /// </summary>
        private void InitMNA(string sName, MTT mtt, string sPropName, bool fRequired, bool fMulti,
            string sDescription, string[] rgsEnum, string sUri, MNA[] rgmnaChild, bool fAllowCRLF)
        {
            m_sName = sName;
            m_sPropName = sPropName;
            m_fRequired = fRequired;
            m_fMulti = fMulti;
            m_mtt = mtt;
            m_sDescription = sDescription;
            m_rgsEnum = rgsEnum;
            m_sUri = sUri;
            m_rgmnaChild = rgmnaChild;
            m_fAllowCRLF = fAllowCRLF;
        }

        public MNA(string sName, MTT mtt, string sPropName, bool fRequired, bool fMulti, string sDescription)
        {
            InitMNA(sName, mtt, sPropName, fRequired, fMulti, sDescription, null, _sNamespace, null, true);
        }

        public MNA(string sName, MTT mtt, string sPropName, bool fRequired, bool fMulti, string sDescription, bool fAllowCRLF)
        {
            InitMNA(sName, mtt, sPropName, fRequired, fMulti, sDescription, null, _sNamespace, null, fAllowCRLF);
        }

        public MNA(string sName, MTT mtt, string sPropName, bool fRequired, bool fMulti, string sDescription,
            MNA[] rgmnaChild)
        {
            InitMNA(sName, mtt, sPropName, fRequired, fMulti, sDescription, null, _sNamespace, rgmnaChild, true);
        }

        public MNA(string sName, MTT mtt, string sPropName, bool fRequired, bool fMulti, string sDescription,
            string[] rgsEnum)
        {
            InitMNA(sName, mtt, sPropName, fRequired, fMulti, sDescription, rgsEnum, _sNamespace, null, true);
        }

        public MNA(string sName, MTT mtt, string sPropName, bool fRequired, bool fMulti, string sDescription,
            string[] rgsEnum, bool fAllowCRLF)
        {
            InitMNA(sName, mtt, sPropName, fRequired, fMulti, sDescription, rgsEnum, _sNamespace, null,
                    fAllowCRLF);
        }

        /// <summary>
        /// Compares the local name and namespace URI exactly, with case significant. The element's
        /// prefix does not matter.
        /// </summary>
        public bool Match(XmlNode node)
        {
            if (node.LocalName == m_sName && node.NamespaceURI == m_sUri)
                return true;
            return false;
        }

        /// <summary>
        /// Stores the value left by ParseAndValidate into ps under m_sPropName. For aliases, the
        /// first alias element creates an AliasMap and stores it as a single value, and every later
        /// alias element adds a pair to that same map object.
        /// </summary>
        public bool ExecAndSave(XmlNode node, Manifest mnfst, Manifest.PS ps, string sLocator)
        {
            // -> Effectively fCheckMatch()
            // -> Execute any operations indicated by tis MNA
            // -> Save the value back into the PS
            Manifest.MP mp;
            AliasMap aliasmap;

            switch(m_mtt)
            {
            case MTT.Spec_Alias:
                mp = new Manifest.MP();
                // FLookupProp copies the MP struct, but mpv.oValue refers to the AliasMap object
                // itself. Adding to it therefore changes the map held in the property set.
                if (!ps.FLookupProp(m_sPropName, ref mp))
                {
                    aliasmap = new AliasMap(mnfst.m_cr);
                    ps.AddProp(m_sPropName, m_mtt, aliasmap, m_fMulti, mnfst.m_cr, sLocator);
                }else aliasmap = (AliasMap) mp.mpv.oValue;
                // m_oValue holds the boxed AMN built by the Spec_Alias branch of ParseAndValidate.
                AliasMap.AMN amn = (AliasMap.AMN) m_oValue;
                aliasmap.Add(amn.lcid, amn.sAlias, sLocator);
                break;

            case MTT.String:
            case MTT.Integer:
            case MTT.Boolean:
            case MTT.Enum:
              if (m_oValue == null)
                  {
                  mnfst.ReportError(sLocator, "at Node {0}: Expected value not found", node.Name);
                  return false;
                  }
              // Returns false when a single-valued property already exists, because AddProp
              // reports the duplicate.
              return ps.AddProp(m_sPropName, m_mtt, m_oValue, m_fMulti, mnfst.m_cr, sLocator);
                

            // Special and Parent store nothing here. Parent values are stored by
            // FProcessGenericNode as child property sets.
            case MTT.Special: 
                break;
            case MTT.Parent: 
                break; // ParseAndVerifyNode() took care of it all....

            default:
                mnfst.ReportError(sLocator, "Internal SDLint failure!  Unknown MTT {0}", m_mtt);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Trims before checking, so line breaks at either end are accepted. For example, "abc\r\n"
        /// passes and "a\nb" fails.
        /// </summary>
        public bool FCheckString(string s)
        {
            string strTrimmed  = s.Trim();
            if (strTrimmed.IndexOf('\r') >= 0 || strTrimmed.IndexOf('\n') >= 0)
              return false;
            return true;
        }

        // The true workhorse for manifest validation -- fn verifies
        // a manifest node and stores the resulting value in this.
        // the caller will pass the Node and its associated MNA to
        // 'ExecAndSave' to take care of saving node info into the
        // manifest property set objects
        public bool ParseAndValidate(XmlNode   node, Manifest mnfst, string sLocator)
        {
            // Given a node and a MNA, pull out the node's value
            // and verify its according to the MNA.

            object o = null; // Value extracted from the node...
            {
                // Only with the -i flag. The node's full inner text is echoed.
                if (_sdlint.fVerboseInfo)
                    mnfst.ReportInfo(sLocator, "Validating Node {0}({1})", node.Name, node.InnerText);
            }
            // Each branch either leaves the parsed value in o or reports an error and returns
            // false. On failure m_oValue is left unchanged and ExecAndSave is not called for this
            // node.
            switch (m_mtt)
            {
            case MTT.Enum:
              {
                // The text is kept as written, not replaced by the list's spelling, so "rtl" is
                // stored as "rtl". Later checks compare without regard to case. Surrounding
                // whitespace is not trimmed, so " RTL" fails to match.
                string s = String.Copy(node.InnerText);
                foreach (string se in m_rgsEnum)
                  if (String.Compare(s, se, true) == 0)
                    {
                    o = s;
                    break;
                    }
                  if (o == null)
                    {
                    // Builds the list of valid values for the message. The Length > 1 test adds a
                    // separator from the second value on, because the first entry is at least two
                    // quote characters long. {"RTL","LTR"} becomes "'RTL', 'LTR'".
                    string sAll = "";
                    foreach (string se in m_rgsEnum)
                      {
                      if (sAll.Length > 1) sAll += ", ";
                      sAll += "'"+se+"'";
                      }

                    mnfst.ReportError(sLocator, "at Node {0}, Enumerated property {1} has illegal value {2}.  Valid values are ({3})", node.Name, m_sName, s, sAll);
                    return false;
                    }
              }
              break;
            case MTT.Spec_Alias:
                {
                    // Super-special spec for <alias lcid=??>, which is used in smartTags, etc.
                    XmlAttributeCollection attrs = node.Attributes;

                    // -1 marks "no lcid attribute seen". It is replaced by 0 for "*" or by the
                    // parsed number.
                    AliasMap.AMN amn = new AliasMap.AMN();
                    amn.lcid = -1;
                    if (attrs != null)
                        foreach (XmlAttribute attr in attrs)
                        {
                            // The attribute name must be exactly "lcid" in lower case. The value
                            // "*" maps to 0; without the attribute lcid stays -1 and is reported
                            // below.
                            if (String.Compare(attr.LocalName, "lcid", false) == 0)
                            {
                                if (attr.Value == "*")
                                    amn.lcid = 0;
                                else
                                    try
                                    {
                                        // Non-numeric or out-of-range text throws, and the catch
                                        // turns this into an error.
                                        amn.lcid = Int32.Parse(attr.Value);
                                    }
                                    catch
                                    {
                                        mnfst.ReportError(sLocator, "at Node {0}, 'lcid' attribute has illegal value '{1}'.  lcid must be a positive integer or '*'", node.Name, attr.Value);
                                        return false;
                                    }
                                // Stops at the first lcid attribute, so any later one is ignored.
                                break;
                            }
                        }
                    if (amn.lcid == -1)
                    {
                        mnfst.ReportError(sLocator, "at Node {0}, required 'lcid' attribute is missing from 'alias' element", node.Name);
                        return false;
                    }

                    // Alias text must be a single line whatever the spec's CR/LF flag, and it is
                    // checked after trimming.
                    amn.sAlias = String.Copy(node.InnerText);
                    if (!FCheckString(amn.sAlias))
                    {
                        mnfst.ReportError(sLocator, "at Node {0}, string value {1} has CR or LF in its value", node.Name, m_sName);
                        return false;
                    }

                    o = amn;
                }
                break;

            case MTT.String:
                {
                    // The raw inner text is kept untrimmed. Every String spec in the static tables
                    // passes false for fAllowCRLF, so all of them reject embedded line breaks.
                    o = String.Copy(node.InnerText);

                    if (!m_fAllowCRLF && !FCheckString((string) o))
                    {
                        mnfst.ReportError(sLocator, "at Node {0}, string value {1} has CR or LF in its value", node.Name, m_sName);
                        return false;
                    }
                }
                break;
            case MTT.Integer:
                {
                    try
                    {
                        // Int32.Parse accepts plain decimal text such as "3600". Text such as
                        // "1e3", "12.5" or a value beyond the int range throws and is reported
                        // here.
                        o = Int32.Parse(node.InnerText);
                    }
                    catch
                    {
                        mnfst.ReportError(sLocator, "at Node {0}, integer property {1} has illegal value '{2}'", node.Name, m_sName, node.InnerText);
                        return false;
                    }
                }
                break;
            case MTT.Boolean:
                {
                    string sBool = node.InnerText;
                    string sBoolTrimmed = sBool.Trim();

                    // Trimmed and compared without regard to case. An empty element such as
                    // <managed/> counts as true, " FALSE " gives false, and "yes" is an error.
                    if (String.Compare(sBoolTrimmed, "true", true) == 0 || sBoolTrimmed.Length == 0)
                        o = true;
                    else
                        if (String.Compare(sBoolTrimmed, "false", true) == 0)
                            o = false;
                        else
                        {
                            mnfst.ReportError(sLocator, "at Node {0}: Could not convert {1} to Boolean value.  Booleans must be 'true' or 'false'", node.Name, node.InnerText);
                            return false;
                        }
                }
                break;

            case MTT.Double:
                o = Double.Parse(node.InnerText);
                break;
            case MTT.Parent:
                break; // ParseAndVerifyNode() took care of it all....

            default:
                mnfst.ReportError(sLocator, "Internal SDLint failure!  Unknown MTT {0}", m_mtt);
                return false;
            }

            // Keeps the value on the shared spec for the ExecAndSave call that FProcessGenericNode
            // makes next.
            m_oValue = o;

            return true;
        }
    }

    /// <summary>
    /// Owns the root property set and the shared CR, and holds the semantic checks that run after
    /// parsing. The constants below are the length and depth limits those checks enforce.
    /// </summary>
    public class Manifest
    {
        /// <summary>
        /// Longest path, in characters, that FValidDirName accepts.
        /// </summary>
        private const int _cchMaxFilename = 220;
        /// <summary>
        /// The depth check allows at most this minus 9 separators, that is 55.
        /// </summary>
        private const int _cmaxDirectories = 64;
        /// <summary>
        /// solutionID may have at most 50 characters, and at most 75 after SEscapeString.
        /// </summary>
        private const int _cchMaxSolutionID = 50;
        private const int _cchMaxSolutionIDEscaped = 75;
        /// <summary>
        /// uri must be shorter than this, so 220 characters pass and 221 fail.
        /// </summary>
        private const int _cchSchemaLibraryUriMax = 221;

        /// <summary>
        /// Kana marks that are always allowed in paths, even when Win32.FPunctFromStringType would
        /// classify them as punctuation in FValidDirName.
        /// </summary>
        private const char _chDakuten = '゛';
        private const char _chHandakuten = '゜';
        private const char _chHiraganaIter = 'ゝ';
        private const char _chHiraganaVoiceIter = 'ゞ';
        private const char _chLongVowel = 'ー';
        private const char _chKatakanaIter = 'ヽ';
        private const char _chKatakanaVoiceIter = 'ヾ';
        /// <summary>
        /// Elements forbidden for each group of file types in FVerifyFile. For managed, regsvr32
        /// and runFromServer, only a true value is refused.
        /// </summary>
        private string [] _rgsExcludeTemplateFile = 
                        {"application", "CLSID", "CLSNAME", "PROGID",
                        "regsvr32", "managed"};
        /// <summary>
        /// Default list, kept for file types that no branch of FVerifyFile reassigns: schema,
        /// primaryTransform and secondaryTransform.
        /// </summary>
        private string [] _rgsExcludeFile =  {"application", "CLSID",
                        "CLSNAME", "PROGID", "regsvr32", "managed", "templateID"};
        private string [] _rgsExcludeHandlerFile =  {"application", "PROGID", "templateID"};
        private string [] _rgsExcludeComFile =  {"CLSID", "CLSNAME", "managed", "templateID"};
        private string [] _rgsExcludeOtherFile =  {"application", "CLSID", "CLSNAME",
                        "PROGID", "templateID", "managed"};
        private string [] _rgsExcludeListFile =  {
                 "application", "CLSID", "CLSNAME", "PROGID", "regsvr32",
                 "managed", "templateID", "runFromServer", "installPath"}; 


        /// <summary>
        /// A single stored value and the XPath-like locator of the element it came from.
        /// Multi-valued properties hold an ArrayList of these.
        /// </summary>
        public struct MPV
        {
            public string sLocator;
            public object oValue;
        }

        /// <summary>
        /// Root property set. FVerifyFile reads uri and updateFrequency from it directly, so it
        /// must be the manifest-level set.
        /// </summary>
        public PS m_ps;
        public CR m_cr;

        /// <summary>
        /// Thin forwarders to the shared CR so that spec code can report through the manifest.
        /// </summary>
        public void ReportError(string sLocator, string s, params object[] args) { m_cr.Error(sLocator, s, args); }
        public void ReportWarning(string sLocator, string s, params object[] args) { m_cr.Warning(sLocator, s, args); }
        public void ReportInfo(string sLocator, string s, params object[] args) { m_cr.Info(sLocator, s, args); }

        public Manifest(CR cr)
        {
            m_ps = new PS();
            m_cr = cr;
        }

        /// <summary>
        /// Accepts "Major" or "Major.Minor", split at the first '.'. "2" is read as 2.0 and "1.5"
        /// passes. "1.2.3" is rejected at once, "1." fails because the minor part is empty, "-1" is
        /// reported as negative, and "a.b" produces two errors. Null returns false with no message;
        /// a missing version is already reported as a required value.
        /// </summary>
        public bool FVerifyVersion(string sVersion, string sLocator)
        {
            // Verify a version string of the form Major[.Minor] where Major and minor are decimal integers..

            if (sVersion == null) return false; // EVIL bad versions kill...

            bool fPassed = true;

            string sMajor, sMinor;
            if (sVersion.IndexOf('.')<0)
            {
                sMajor = sVersion;
                sMinor = "0";
            }
            else
            {
                sMajor = sVersion.Substring(0, sVersion.IndexOf('.'));
                sMinor = sVersion.Substring(sVersion.IndexOf('.')+1);

                if (sMinor.IndexOf('.')>=0)
                {
                    m_cr.Error(sLocator, "Version string '{0}' is illegal (format must be Major[.Minor]).  String contains multiple decimal points", sVersion);
                    return false;
                }
            }

            // The major and minor parts are checked independently, so a single version string can
            // yield two errors.
            try
            {
                if (Int32.Parse(sMajor)<0)
                {
                    fPassed = false;
                    m_cr.Error(sLocator, "Major version number from '{0}' is negative.", sVersion);
                }
            }
            catch
            {
                fPassed = false;
                m_cr.Error(sLocator, "Major version number '{0}' from '{1}' is illegal (format must be Major[.Minor]).", sMajor, sVersion);
            }

            try
            {
                if (Int32.Parse(sMinor)<0)
                {
                    fPassed = false;
                    m_cr.Error(sLocator, "Minor version number from '{0}' is negative (format must be Major[.Minor]).", sVersion);
                }
            }
            catch
            {
                fPassed = false;
                m_cr.Error(sLocator, "Minor version number '{0}' from '{1}' is illegal (format must be Major[.Minor]).", sMinor, sVersion);
            }

            return fPassed;
        }

        /// <summary>
        /// Tries the names in the listed order and stops at the first match, writing that listed
        /// spelling (for example "com.") into sError. Matching ignores case.
        /// </summary>
        public bool FPathHasDOSDeviceName(string sPath, ref string sError)
        {
            // DOS device names make Wordweb puke.... Kill 'em on site.

            string[] rgsDOS = {
                              "com.",
			                  "lpt.",
			                  "aux",
			                  "prn",
			                  "nul",
			                  "con",
			                  "CLOCK$"
                              };

            foreach (string sDOS in rgsDOS)
            {
                // Each name must be a whole path segment. It may follow any directories ending in
                // '/' or '\', and it may be followed only by '.' or '\' and more text. The '.' in
                // "com." and "lpt." is an unescaped regex wildcard, so it matches one character of
                // any kind. The '$' of "CLOCK$" is escaped, so it matches itself. "docs\nul.txt" and
                // "a/com1" match, while "null" does not match because 'l' is not '.' or '\'.
                Regex r = new Regex(@"^(.*[\\/]+)*"+sDOS.Replace("$", @"\$")+@"([\\\.]+.*)*$", RegexOptions.IgnoreCase);
                if (r.IsMatch(sPath))
                {
                    sError = sDOS;
                    return true;
                }
            }

            return false;
        }
        /// <summary>
        /// Runs after the whole tree is parsed. It first walks the tree through FVerifyPropertySet,
        /// which reaches solutions, files and registry keys, and then applies manifest-level rules.
        /// It records every failure and keeps going, so a single run reports all problems.
        /// </summary>
        public bool FVerifyManifest(PS ps)
        {
            // This fn checks the holistic properties of the manifest.  The equivalent of checking
            // object importance and object graph consistancy...

            bool fResult = true;

            fResult = FVerifyPropertySet(_sdlint._rgmnaManifest, ps);

            // If version is missing, the lookup gives null and FVerifyVersion fails silently,
            // because FVerifyPropertySet has already reported the missing required value.
            if (!FVerifyVersion((string) ps.OLookupProp("version"), ps.SLocatorForProp("version")))
                fResult = false;

            string uri = (string) ps.OLookupProp("uri");
            // The fallback only affects the checks in this method. FVerifyFile applies the same
            // fallback separately.
            if (uri == null)
            {
                m_cr.Warning(null, "No uri element was found, the default uri '{0}' will be used", _sOtherUrn);
                uri = _sOtherUrn;
            }

            if (uri.Length >= _cchSchemaLibraryUriMax) // NOTE THIS LENGTH IS SPECIFIED
            {
                fResult = false;
                m_cr.Error(ps.SLocatorForProp("uri"), "uri value '{0}' is longer than the max length {1}", uri, _cchSchemaLibraryUriMax);
            }

            object o = ps.OLookupProp("updateFrequency");
            if (o!=null)
            {
                // Safe to unbox as int because the only way to store updateFrequency is the
                // Integer parse.
                int i = (int) o;
                if (i < 0)
                {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("updateFrequency"), "updateFrequency '{0}' is illegal.  Must not be negative", i);
                }
            }

            // solution is multi-valued, so this is an ArrayList of MPV entries, each holding a
            // child PS.
            ArrayList plmpvSolutions = (ArrayList) ps.OLookupProp("solution");
            
            // With the default uri, the manifest may have at most one solution of any type.
            // Otherwise only solutions of type "schema" are limited to one. For example, three
            // solutions under the default uri produce one error that reports the count 3.
            if (plmpvSolutions != null)
                if (uri == _sOtherUrn)
                {
                    // Check that only 1 solution exists...
                    if (plmpvSolutions.Count > 1)
                    {
                        fResult = false;
                        m_cr.Error(ps.SLocatorForProp("propSetType"), "Manifests with uri = '{0}' must have only 1 solution.  {1} solutions is illegal", uri, plmpvSolutions.Count);
                    }
                }
                else
                {
                    // Verify that only one solution of type schema exists
                    bool fSchemaSolutionFound = false;

                    foreach (Manifest.MPV mpv in plmpvSolutions)
                    {
                        Manifest.PS psSolution = (Manifest.PS)mpv.oValue;

                        // if the type was missing we'll have already itempatized that error...
                        string sType = (string) psSolution.OLookupProp("type");

                        if (sType == null)
                        {
                            fResult = false;
                            m_cr.Error(mpv.sLocator, "Solution is missing mandatory element 'type'");
                        }
                        else
                            if (String.Compare(sType, "schema", true) == 0)
                            {
                                if (fSchemaSolutionFound)
                                {
                                    fResult = false;
                                    m_cr.Error(mpv.sLocator, "Manifests can have only ONE schema solution.  Multiple schema solutions encountered");
                                }
                                // The flag is set after the first schema solution is seen, so each
                                // later schema solution gets its own error.
                                fSchemaSolutionFound = true;
                            }
                    }
                }

            // Each manifestURL value is checked in three ways: its filename must parse, it must
            // not contain a DOS device name, and it must not be empty. An empty value fails both
            // the filename parse ("Path is zero length") and the length test, so it yields two
            // errors.
            ArrayList rgpsManifestURL = (ArrayList) ps.OLookupProp("manifestURL");
            if (rgpsManifestURL != null)
                foreach (MPV mpv in rgpsManifestURL)
                {
                    string   sT     = (string) mpv.oValue;
                    string   sError = "";

                    // Make sure the 'manifestURL' value is a legit filename

                    string sFileName = SFilenameFromPath(sT, ref sError);
                    if (sFileName == null)
                    {
                        m_cr.Error(mpv.sLocator, "manifestURL failed to parse: {0}", sError);
                        fResult = false;
                    }

                    if (FPathHasDOSDeviceName(sT, ref sError))
                    {
                        m_cr.Error(mpv.sLocator, "manifestURL '{0}' has DOS device name '{1}'", sT, sError);
                        fResult = false;
                    }

                    if (sT.Length == 0)
                    {
                        fResult = false;
                        m_cr.Error(mpv.sLocator, "manifestURL value {0} is zero length", sT);
                    }
                }

            // Make sure there are solutions -or- the wordweb manifest URL
            if ((plmpvSolutions == null || plmpvSolutions.Count == 0) && (rgpsManifestURL == null || rgpsManifestURL.Count == 0))
            {
                // Raised when neither the solution list nor the manifestURL list has any entry.
                fResult = false;
                m_cr.Error("", "Manifest has no solutions or manifestURL.  This manifest does NOTHING!");
            }

            return fResult;
        }

        /// <summary>
        /// In the mode FVerifySolution uses (fFileSys true), each of " % / : &lt; &gt; ? \ | is
        /// replaced by '_' and every other character is copied. "a:b/c" becomes "a_b_c", with the
        /// same length.
        /// </summary>
        private string SEscapeString(string s, bool fFileSys)
        {
            string sResult = "";

            foreach(Char ch in s)
            {
                if (!fFileSys) 
                {
                    if (ch == '\\')
                        sResult += "%5c";
                    else
                        if (ch == '%')
                            sResult += "%25";
                }else 
                {
                    switch(ch)
                    {
                    case '\"':
                    case '%':
                    case '/':
                    case ':':
                    case '<':
                    case '>':
                    case '?':
                    case '\\':
                    case '|':
                        sResult += "_";
                        break;
                    default:
                        sResult += ch;
                        break;
                    }
                }
            }
            return sResult;

        }

        /// <summary>
        /// Called once per solution PS by FVerifyPropertySet, after that solution's own children
        /// have been verified. It checks the parent link, the solutionID limits, the file types
        /// each solution type needs, and the context rule.
        /// </summary>
        public bool FVerifySolution(PS ps)
        {
            // This fn checks for a valid solutionRoot

            bool fResult = true;

            // FProcessGenericNode added parentPropSet pointing at the PS that held this element.
            // For a solution this is the root, whose propSetType is "manifest".
            PS psManifest = (PS) ps.OLookupProp("parentPropSet"); // why are we here..
            // Verify that we're really a sub-prop-set of a manifest...
            if ((string) psManifest.OLookupProp("propSetType") != "manifest")
            {
                fResult = false;
                // This should never happen..
                m_cr.Error(psManifest.SLocatorForProp("manifest"), "Illegal hierarchy");
            }

            // Up first, verify the solutionID...

            string sTmp = (string) ps.OLookupProp("solutionID");
            // The ID fails when it is missing, equals "None" in any case, is empty, is longer than
            // 50 characters, or escapes to more than 75. For example, a 51-character ID is
            // rejected by the length test.
            if (sTmp == null || String.Compare(sTmp, "None", true)==0)
            {
                fResult = false;
                // When solutionID is absent, the error points at the solution element itself
                // through its propSetType locator.
                m_cr.Error((sTmp==null)?ps.SLocatorForProp("propSetType"):ps.SLocatorForProp("solutionID"), "solutionID must be specified and cannot be 'none'");
            }
            else
                if (sTmp.Length == 0)
                {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("solutionID"), "solutionID must be specified and cannot empty");
                }
                else
                    if (sTmp.Length > _cchMaxSolutionID)
                    {
                        fResult = false;
                        m_cr.Error(ps.SLocatorForProp("solutionID"), "solutionID value '{0}' is longer than max length {1}", sTmp, _cchMaxSolutionID);
                    }
                    else
                    {
                        sTmp = SEscapeString(sTmp, true);
                        if (sTmp.Length > _cchMaxSolutionIDEscaped)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp("solutionID"), "solutionID expands to an escaped value of '{0}' which longer than max length {1}", sTmp, _cchMaxSolutionID);
                        }
                    }

            // Get the ST...
            string sType = (string) ps.OLookupProp("type");
            if (sType == null)
            {
                fResult=false;
                m_cr.Error(ps.SLocatorForProp("propSetType"), "Solution is missing a 'type'.  Unable to validate solution");
            }
            else
            {
                // Solutions of type "other" skip the file rules. A schema solution needs exactly
                // one file of type schema, and a transform needs exactly one primaryTransform. A
                // smartDocument needs at least one solutionActionHandler, solutionList or
                // solutionActionAndRecognizer file, and several are allowed.
                if (String.Compare(sType, "other", true) != 0)
                {
                    // Verify that solution has the right files, etc...
                    // (can't make too many other assumptions b/c file types support mutiple solutions
                    ArrayList plmpvFiles = (ArrayList) ps.OLookupProp("file");

                    bool fPrimaryFound = false;
                    if (plmpvFiles != null)
                        foreach (MPV mpvFile in plmpvFiles)
                        {
                            Manifest.PS psFile = (Manifest.PS)mpvFile.oValue;
                            string sTypeFile = (string)psFile.OLookupProp("type");
                            if (sTypeFile == null)
                            {
                                // A file without a type ends the whole solution check here with
                                // false, so the context rules below are not applied to this
                                // solution.
                                m_cr.Error(ps.SLocatorForProp("propSetType"), "Solution is missing mandatory element 'type'.  Aborting solution verification");
                                return false;
                            }

                            // Verify that schemas & transforms REQUIRE the primary a-h/r -or- tl file types...
                            if (String.Compare(sType, "schema", true)==0 && String.Compare(sTypeFile, "schema", true)==0 ||
                                String.Compare(sType, "transform", true)==0 && String.Compare(sTypeFile, "primaryTransform", true)==0)
                            {
                                if (fPrimaryFound)
                                {
                                    fResult = false;
                                    // The first primary file only sets the flag. Each further one
                                    // logs this error, naming the type twice through {1}.
                                    m_cr.Error(mpvFile.sLocator, "Multiple {1} elements found. Solution type {0} must have only one {1} element", sType, sTypeFile);
                                }
                                fPrimaryFound = true;
                            }
                            if (String.Compare(sType, "smartDocument", true)==0 &&
                               (String.Compare(sTypeFile, "solutionActionHandler", true)==0 ||
                                String.Compare(sTypeFile, "solutionList", true)==0 ||
                                String.Compare(sTypeFile, "solutionActionAndRecognizer", true)==0))
                              fPrimaryFound = true;
                        }
                    if (!fPrimaryFound)
                    {
                        // Maps the solution type to the file kind it needs, for the error message.
                        // Solution types without a required primary file leave it null, and no
                        // error is raised.
                        string sReqRqdFile = null;
                        if (String.Compare(sType, "schema", true)==0)
                            sReqRqdFile = "schema";
                        else
                            if (String.Compare(sType, "transform", true)==0)
                                sReqRqdFile = "primaryTransform";
                            else
                                if (String.Compare(sType, "smartDocument", true)==0)
                                    sReqRqdFile = "solutionActionHandler, solutionList, or solutionActionAndRecognizer";
                        if (sReqRqdFile != null)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp("type"), "Solutions of type '{0}' require a file of type {1}", sType, sReqRqdFile);
                        }
                    }
                }

                // Deal with context on solutions
                string sContext = (string) ps.OLookupProp("context");
                // A transform solution must have a non-empty context, and every other type must
                // have no context element at all. Under this rule even an empty context on a
                // non-transform solution is an error.
                if (String.Compare(sType, "transform", true) == 0)
                {
                    // transform solutions require a 'context'
                    if (sContext == null || sContext.Length == 0)
                    {
                        fResult = false;
                        m_cr.Error(ps.SLocatorForProp("type"), "Solutions of type 'transform' MUST HAVE a 'context'.");
                    }
                }
                else // context only valid with transform solutions
                  if (sContext != null)
                  {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("type"), "Solution type '{0}' MUST NOT have a context. Only solutions of type 'transform' can have a 'context'.", sType);
                  }
            }

            return fResult;
        }

        /// <summary>
        /// fLocal selects '\' as the separator and otherwise '/'. The steps return at the first
        /// failure, except the character scan, which gathers every illegal character into sError
        /// before failing. Examples: "a/../b" fails on "..", and "dir\" fails on the trailing
        /// separator when local.
        /// </summary>
        public bool FValidDirName(string sPath, bool fLocal, ref string sError)
        {
            // Determine is directory string is valid given DOS restrictions (and byte-grind checks)

            char chDirSep = fLocal?'\\':'/';
            bool fResult = true;
            int cDirs   = 0;

            sError = "";

            // Step 0: don't bother w/ obvious zero-length null strings
            int cchDirTotal = sPath.Length;
            if (cchDirTotal == 0)
            {
                // The check for length zero also protects the Substring(0,1) call in the
                // leading-separator test.
                sError = "Path is zero length";
                return false;
            }

            // Step 1: Verify directory length is < max
            if (cchDirTotal > _cchMaxFilename)
            {
                sError = "Path is > "+_cchMaxFilename;
                return false;
            }

            // Step 2: directory must not contain a full path '..'  (This could be weakened to allow relatv paths directly below DOC/XLS/TMP ROOT
            if (sPath.IndexOf("..")>=0)
            {
                sError = "Path '"+sPath+"' contains a relative path ('..')";
                return false;
            }

            // Step 3: Must not contain a UNC '\\'
            if (sPath.IndexOf("\\\\")>=0)
            {
                sError = "Path '"+sPath+"' contains a UNC path ('\\\\')";
                return false;
            }

            // Step 4: Must not end with a '\' termination
            if (sPath.LastIndexOf(chDirSep) == sPath.Length - 1)
            {
                // A path with no separator gets -1 from LastIndexOf, which can never equal Length
                // - 1 for a non-empty path, so such paths pass this test.
                sError = "Path '"+sPath+"' cannot end with '"+chDirSep+"'";
                return false;
            }

            // Step 5: Must not start with a '\' termination
            if (sPath.Substring(0,1) == chDirSep.ToString())
            {
                sError = "Path '"+sPath+"' cannot begin with '"+chDirSep+"'";
                return false;
            }

            // Step 6: Dir must not be a DOS device name
            if (FPathHasDOSDeviceName(sPath, ref sError))
            {
                // sError from FPathHasDOSDeviceName holds the matched name, and it is wrapped into
                // the full message here.
                sError = "Path '"+sPath+"' has a DOS device name: '"+sError+"'";
                return false;
            }

            // Step 7: grizzly byte-grind of every char to proove that it's OK
            foreach (Char ch in sPath)
            {
                // A character in the explicit allow-list (the separator, the listed ASCII symbols
                // and the kana marks) always passes. Any other character fails when
                // Win32.FPunctFromStringType returns true for it.
                if (ch != chDirSep && ch != '.'   && ch != '{' &&
                    ch != '}'    && ch != '-'   && ch != '%' &&
                    ch != '\''   && ch != '&'   && ch != '#' &&
                    ch != '@'    && ch != '_'   && ch != '+' &&
                    ch != '('    && ch != ')'   && ch != ',' &&
                    ch != ';'    && ch != '^'   && ch != '~' &&
                    ch != '$' &&
                    // Hiragana & Katakana punctuation symou-on...
                    ch != _chDakuten     && ch != _chHandakuten &&
                    ch != _chHiraganaIter && ch != _chHiraganaVoiceIter &&
                    ch != _chLongVowel && ch != _chKatakanaIter &&
                    ch != _chKatakanaVoiceIter &&
                    Win32.FPunctFromStringType(ch))
                {
                    // Failures are joined with ", ", so one message lists every bad character in
                    // order.
                    if (sError.Length > 0) sError += ", ";
                    sError += "Character '"+ch+"' is illegal in a path '"+sPath+"'";
                    fResult = false;
                }

                // Separators are counted for the depth limit applied after the scan.
                if (ch == chDirSep) cDirs++;
            }

            // The depth limit is checked only when every character passed.
            if (!fResult)
                return fResult;

            // Step 5: Check directory depths (makes sure no clients get a RTE on long-paths
            if (cDirs > Manifest._cmaxDirectories-9)
            {
                // 64 - 9 gives 55, so a path with 56 separators is rejected.
                int nDirs = Manifest._cmaxDirectories-9;
                sError = "Too many directories in path '"+sPath+"'; Maximum is "+nDirs;
                return false;
            }

            return fResult;
        }

        public string SFilenameFromPath(string sPath, ref string sError)
        {
            if (sPath == null)
            {
                sError = "Path is null";
                return null;
            }

            // LTRIM Http:(//someplace/?)| \\someplace\ | file:///c|/?
            if (sPath.IndexOf("http:")==0 || sPath.IndexOf("https:")==0 || sPath.IndexOf("ftp:")==0)
            {
                // Find filename...

                string sRet;

                // Takes whichever separator occurs later. With neither present, the whole string
                // is returned.
                int    iLast = sPath.LastIndexOf('/');
                iLast = Math.Max(sPath.LastIndexOf('\\'), iLast);
                if (iLast < 0)
                    sRet = sPath;
                else
                    sRet = sPath.Substring(iLast+1);

                return sRet;
            }

            int     iStart = 0;
            int     cchTotal = sPath.Length;
            // Any '/' in the path makes '/' the separator for both validation and the final split.
            // Otherwise '\' is used and the path is treated as local.
            bool    fSlash = sPath.IndexOf('/')>=0;

            // A leading "\\" is skipped, so "\\server\share\a.xml" validates "server\share\a.xml".
            // This also keeps the UNC test in FValidDirName from seeing the leading pair.
            if (cchTotal >= 2 && sPath.Substring(0,2)=="\\\\")
                iStart += 2;

            if (cchTotal >= 8 && sPath.Substring(0,8)=="file:///")
            {
                fSlash = true;
                iStart += 8;
            }

            if (cchTotal >= (iStart+3) && sPath.Substring(iStart+1,1)==":")
                if (sPath.Substring(iStart+2,1)==(fSlash?"/":"\\"))
                    iStart+=3;

            if (!FValidDirName(sPath.Substring(iStart), !fSlash, ref sError))
                return null;

            string sName;

            // The search covers the whole path, including any skipped prefix. When the separator
            // is absent or at index 0, the name is everything from iStart on.
            int     iLastSep = sPath.LastIndexOf(fSlash?'/':'\\');
            if (iLastSep <= 0)
                sName = sPath.Substring(iStart);
            else
                sName = sPath.Substring(iLastSep+1);

            return sName;

        }
        /// <summary>
        /// Only warns and always returns true. keyName should start with "$solutionRoot" (case
        /// ignored) or with one of the hive names (case significant, trailing backslash included).
        /// "HKEY_CURRENT_USER" alone does not match, because each prefix ends with '\'.
        /// </summary>
        public bool FVerifyRegistryKey(PS ps)
        {
            string sKeyName = (string) ps.OLookupProp("keyName");
            if (sKeyName != null)
            {
                string[] rgsEnvVars = { "$solutionRoot" };
                string[] rgsKeys = 
                {
                    "HKEY_CURRENT_USER\\",
                    "HKEY_LOCAL_MACHINE\\",
                    "HKEY_CLASSES_ROOT\\",
                    "HKEY_CURRENT_CONFIG\\",
                    "HKEY_USERS\\",
                    "HKEY_PERFORMANCE_DATA\\"
                };

                bool fFound = false;
                string sAll = "";
                int i = 0;
                // Pass 0 checks the variable prefixes with case ignored, and pass 1 checks the
                // hive roots with case significant. break leaves only the inner loop, so the
                // second pass still runs, but fFound stays true and no warning follows. sAll is
                // only used when nothing matched, and then it lists every prefix tried.
                for (i = 0; i<2; i++)
                foreach (string sKey in i==0?rgsEnvVars:rgsKeys)
                {
                    if (sKeyName.Length>= sKey.Length && 
                        String.Compare(sKeyName.Substring(0, sKey.Length), sKey, i == 0)==0)
                    {
                        fFound = true;
                        break;
                    }
                    if (sAll.Length > 0) sAll += ", ";
                    sAll += "'"+sKey+"'";
                }
                if (!fFound)
                    m_cr.Warning(ps.SLocatorForProp("keyName"), "keyName '{0}' does not specify an absolute registry location -- it does not start with a defined key location ({1})", sKeyName, sAll);
            }
            return true;
        }

        /// <summary>
        /// Called once per file PS. It checks the version, applies rules for the file type, picks
        /// the list of forbidden elements for that type, then validates filePath and any
        /// installPath. Only a missing type stops the checks early.
        /// </summary>
        public bool FVerifyFile(PS ps)
        {
            bool fResult = true;

            if (!FVerifyVersion((string) ps.OLookupProp("version"), ps.SLocatorForProp("version")))
                fResult = false;

            // For a file, parentPropSet is the enclosing solution, whose type decides where schema
            // and transform files may appear.
            PS psSolution = (PS) ps.OLookupProp("parentPropSet");

            string sSolutionTypeSolution =  (string) psSolution.OLookupProp("type");
            string sType = (string) ps.OLookupProp("type");

            string[] rgs = _rgsExcludeFile;
            if (sType == null)
            {
                m_cr.Error(ps.SLocatorForProp("propSetType"), "File is missing manadatory element 'type'.  Aborting File verification");
                return false;
            }

            if (String.Compare(sType, "schema", true) == 0)
            {
                if (sSolutionTypeSolution == null || String.Compare(sSolutionTypeSolution, "schema", true) != 0)
                {
                   fResult = false;
                   m_cr.Error(ps.SLocatorForProp("type"), "Files of type 'schema' can only appear under solutions of type 'schema'"); 
                }

                // ?? applies the same default-uri fallback as FVerifyManifest, so a manifest
                // without a uri cannot hold schema files.
                if (((string) m_ps.OLookupProp("uri") ?? _sOtherUrn) == _sOtherUrn)
                {
                  fResult = false;
                  m_cr.Error(ps.SLocatorForProp("type"), "Manifests with uri='{0}' cannot contain schema files", _sOtherUrn);
                }
            }

            if (String.Compare(sType, "template", true) == 0)
            {
                 object oUpdateFrequency = m_ps.OLookupProp("updateFrequency");
                 string sTemplateID = (string)ps.OLookupProp("templateID");

                // templateID over 255 characters is rejected, whatever the update setting.
                if (sTemplateID != null && sTemplateID.Length > 255)
                  {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("templateID"), "The templateID '{0}' is longer than 255 characters.", sTemplateID);
                  }

                // Only an updateFrequency greater than zero makes templateID mandatory. A value of
                // 0 or an absent value does not.
                if (oUpdateFrequency != null && ((int)oUpdateFrequency) > 0)
                    // templateID becomes unique ID used for update management
                    if (sTemplateID == null || sTemplateID.Length == 0)
                       {
                       fResult = false;
                       m_cr.Error(ps.SLocatorForProp("propSetType"), "This manifest specifies an 'updateFrequency'.  All files of type 'template' must have a 'templateID' if an updateFrequency is specified on the manifest");
                       }

                rgs = _rgsExcludeTemplateFile;
            }

            if (String.Compare(sType, "primaryTransform", true) == 0 || String.Compare(sType, "secondaryTransform", true) == 0)
            {
                if (String.Compare(sSolutionTypeSolution, "transform", true) != 0)
                {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("type"), "Files of type {0} can only appear under 'transform' solutions", sType);
                }
            }

            // For handler and recognizer types, the managed flag decides the class reference. When
            // managed is true, CLSNAME is required and CLSID forbidden. When managed is false or
            // absent, CLSID is required and CLSNAME forbidden. Neither value may contain a
            // backslash.
            if (String.Compare(sType, "actionHandler", true) == 0 || 
                String.Compare(sType, "recognizer", true) == 0 ||
                String.Compare(sType, "solutionActionHandler", true) == 0 || 
                String.Compare(sType, "solutionRecognizer", true) == 0 ||
                String.Compare(sType, "actionAndRecognizer", true) == 0 || 
                String.Compare(sType, "solutionActionAndRecognizer", true) == 0)
            {
                object oManaged = ps.OLookupProp("managed");
                string sCLSID     = (string) ps.OLookupProp("CLSID");
                string sCLSNAME = (string) ps.OLookupProp("CLSNAME");

                bool fManaged;

                if (oManaged != null)
                    fManaged = (bool) oManaged;
                else
                    fManaged = false;

                    if (fManaged)
                    {
                        if (sCLSNAME == null)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp("type"), "Files of type '{0}' with 'managed' == TRUE require a 'CLSNAME'", sType);
                        }

                        if (sCLSID != null)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp("type"), "Files of type '{0}' with 'managed' == TRUE must NOT have a 'CLSID'", sType);
                        }
                    }
                    else
                    {
                        if (sCLSNAME != null)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp("type"), "Files of type '{0}' with 'managed' == FALSE must NOT have a 'CLSNAME'", sType);
                        }

                        if (sCLSID == null)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp("type"), "Files of type '{0}' with 'managed' == FALSE require a 'CLSID'", sType);
                        }
                    }

                    if (sCLSID != null && sCLSID.IndexOf('\\')>=0)
                    {
                        fResult = false;
                        m_cr.Error(ps.SLocatorForProp("CLSID"), "'CLSID' value '{0}' must not contain backslashes (\\)", sCLSID);
                    }

                    if (sCLSNAME != null && sCLSNAME.IndexOf('\\')>=0)
                    {
                        fResult = false;
                        m_cr.Error(ps.SLocatorForProp("CLSNAME"), "'CLSNAME' value '{0}' must not contain backslashes (\\)", sCLSNAME);
                    }
                    rgs = _rgsExcludeHandlerFile;
            }

            // A COMAddin needs a PROGID without backslashes and at least one application element.
            // Each application value must equal one of the names in rgsApps, with case ignored.
            if (String.Compare(sType, "COMAddin", true) == 0)
            {
                string sPROGID = (string) ps.OLookupProp("PROGID");

                if (sPROGID == null || sPROGID.Length == 0)
                {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("type"), "Files of type 'COMAddin' MUST have a 'PROGID'");
                }

                if (sPROGID != null && sPROGID.IndexOf('\\')>=0)
                {
                    fResult = false;
                    m_cr.Error(ps.SLocatorForProp("PROGID"), "'PROGID' value '{0}' must not contain backslashes (\\)", sPROGID);
                }

                string[] rgsApps = { "Word", "Excel"};

                MP mp = new MP();
                // application is multi-valued, so the stored value is an ArrayList of MPV entries,
                // each checked on its own.
                if (ps.FLookupProp("application", ref mp))
                    foreach (MPV mpv in (ArrayList)mp.mpv.oValue)
                    {
                        bool fFound = false;
                        // sAll lists every allowed name for the message. It is only complete when
                        // no name matched, which is the only case in which it is used.
                        string sAll = "";
                        foreach (string sApp in rgsApps)
                        {
                            if (String.Compare((string) mpv.oValue, sApp, true) == 0)
                            {
                                fFound = true;
                                break;
                            }
                            if (sAll.Length>0) sAll += ", ";
                            sAll += sApp;
                        }
                        if (!fFound)
                        {
                            fResult = false;
                            m_cr.Error(mpv.sLocator, "Application element value '{0}' illegal.  Must be one of {{ {1} }}", mpv.oValue, sAll);
                        }
                    }
                else
                {
                    m_cr.Error(ps.SLocatorForProp("type"), "File of type 'COMAddin' MUST specify an 'application'");
                    fResult = false;
                }

                rgs = _rgsExcludeComFile;
            }

            if (String.Compare(sType, "other", true) == 0)
                rgs = _rgsExcludeOtherFile;

            if (String.Compare(sType, "solutionList", true) == 0 || String.Compare(sType, "smartTagList", true) == 0 || String.Compare(sType, "installPackage", true) == 0)
                rgs = _rgsExcludeListFile;

            // && binds tighter than ||, so for managed, regsvr32 and runFromServer only a true
            // value is an error, while any other listed element is an error just by being present.
            // A template file with <managed>false</managed> passes, and one with a CLSID element
            // fails.
            foreach (string s in rgs)
                if (ps.OLookupProp(s) != null)
                    if (s != "managed" && s != "regsvr32" && s != "runFromServer" || ((bool)ps.OLookupProp(s))) // if managed or regsvr32/runFromServer specified in a file type it must be 'false' (specifed)
                        {
                            fResult = false;
                            m_cr.Error(ps.SLocatorForProp(s), "Files of type '{0}' must not have the {1} element", sType, s);
                        }


            // Verify that the filePath value
            string sPath = (string) ps.OLookupProp("filePath");
            // filePath is required. When it is absent, SFilenameFromPath reports "Path is null",
            // so this adds a second error to the missing-value one.
            string sError = "";
            string sFileName = SFilenameFromPath(sPath, ref sError);
            if (sFileName == null)
            {
                m_cr.Error(ps.SLocatorForProp("filePath"), "filePath failed to parse: {0}", sError);
                fResult = false;
            }

            // installPath is optional. When present, it must not appear together with
            // runFromServer true, must be at most 100 characters, and must pass the local
            // directory checks using '\'.
            sPath = (string) ps.OLookupProp("installPath");

            if (sPath != null)
            {
                object oRunFromServer = ps.OLookupProp("runFromServer");

                // install path is oblivious to 'runFromServer'...
                if (oRunFromServer != null && ((bool)oRunFromServer) == true)
                {
                    m_cr.Error(ps.SLocatorForProp("installPath"), "When 'runFromServer' is specified, 'installPath' MUST NOT be present");
                    fResult = false;
                }

                if (sPath.Length > 100)
                {
                    m_cr.Error(ps.SLocatorForProp("installPath"), "'installPath' value '{0}' must not exceed 100 characters", sPath);
                    fResult = false;
                }

                // Validate directory...
                if (!FValidDirName(sPath, true, ref sError))
                {
                    m_cr.Error(ps.SLocatorForProp("installPath"), "'installPath' value '{0}' does not specify a valid directory: {1}", sPath, sError);
                    fResult = false;
                }
            }

            return fResult;
        }
        /// <summary>
        /// Checks one level of specs against a property set. A missing required entry is reported.
        /// For Parent entries it recurses into each child set first and then runs the semantic
        /// checker chosen by element name (solution, file or registryKey). Leaf values are not
        /// re-parsed here.
        /// </summary>
        public bool FVerifyPropertySet(MNA[] rgmna, PS ps)
        {
            bool fResult = true;

            foreach(MNA mna in rgmna)
            {
                MP mp = new MP();

                // Lookup uses the storage name, which is the key AddProp used during parsing.
                if (ps.FLookupProp(mna.m_sPropName, ref mp))
                {
                    // We now need to ensure each MNA in the MPV is OK and if it's a PS, check for
                    // out special manifest referenced names(ie solution ids, app and PowerPoint, etc)
                    if (mna.m_mtt == MNA.MTT.Parent)
                        foreach (MPV mpv in (ArrayList)mp.mpv.oValue)
                        {
                            PS psChild = (PS) mpv.oValue;

                            if (!FVerifyPropertySet(mna.m_rgmnaChild, psChild))
                                fResult = false;

                            // Check for manifest referenced vars...
                            if (mna.m_sName == "solution")
                              {
                               if (!FVerifySolution(psChild))
                                    fResult = false;
                              }
                            else if (mna.m_sName == "file")
                              {
                               if (!FVerifyFile(psChild))
                                    fResult = false;
                              }
                            else if (mna.m_sName == "registryKey")
                              {
                               if (!FVerifyRegistryKey(psChild))
                                    fResult = false;
                              }
                        }
                }else
                   if (mna.m_fRequired)
                   {
                     // The enclosing set's propSetType names the container in the message and
                     // gives its locator.
                     m_cr.Error(ps.SLocatorForProp("propSetType"), "Required value {0} missing from {1}.", mna.m_sName, (string)ps.OLookupProp("propSetType"));
                     fResult = false;
                   }
            }
            return fResult;
        }

        /// <summary>
        /// One stored property. For multi-valued properties, mpv.oValue is an ArrayList of MPV and
        /// mpv.sLocator stays null, so SLocatorForProp returns null for them; per-value locators
        /// live in each list entry.
        /// </summary>
        public struct MP
        {
            public string sPropName;
            public MNA.MTT mtt;

            public bool fMulti;
            public MPV mpv; // The most common case is a MP value...
        }

        /// <summary>
        /// An ordered list of MP entries. Every lookup is a linear scan that returns the first
        /// entry whose name matches with case significant.
        /// </summary>
        public class PS  // a manifest Property Set
        {
            private ArrayList m_plmpProps;

            public PS()
            {
                m_plmpProps = new ArrayList();
            }

            /// <summary>
            /// The first value of a single-valued name is stored and a repeat is reported as a
            /// duplicate. Values of a multi-valued name are appended to one list, so two solution
            /// elements become a list of two MPV entries. FLookupProp runs first in every call, so
            /// fFound is set even when fMulti is true.
            /// </summary>
            public bool AddProp(string sName, MNA.MTT mtt, object o, bool fMulti, CR cr, string sLocator)
            {
                MP mpNew = new MP();
                bool fFound = false;

                if(!(fFound = FLookupProp(sName, ref mpNew)) && !fMulti)
                {
                    mpNew.mtt = mtt;
                    mpNew.sPropName = sName;
                    mpNew.mpv.sLocator = sLocator;
                    mpNew.mpv.oValue = o;
                    mpNew.fMulti = fMulti;
                    m_plmpProps.Add(mpNew);
                    return true;
                }
                else
                {
                  if (!fMulti)
                  {
                    cr.Error(sLocator, "Duplicate value specified for {0}.", sName);
                    return false;
                  }
                  else
                  {
                    ArrayList plmpvNew = null;
                    if (fFound) 
                        plmpvNew = (ArrayList) mpNew.mpv.oValue;
                    else
                    {
                        mpNew.mtt = mtt;
                        mpNew.sPropName = sName;
                        mpNew.fMulti = fMulti;
                    }

                    if (plmpvNew == null)
                       plmpvNew = new ArrayList();

                    MPV mpvNew = new MPV();
                    mpvNew.oValue = o;
                    mpvNew.sLocator = sLocator;
                    plmpvNew.Add(mpvNew);
                    // MP is a struct, so mpNew is a copy of the stored entry. When the name
                    // already exists, the ArrayList is shared by reference, and appending to it
                    // updates the stored property. When the name is new, the struct is filled here
                    // and appended to m_plmpProps below.
                    mpNew.mpv.oValue = plmpvNew;

                    if (!fFound)
                      m_plmpProps.Add(mpNew);

                    return true;
                  }
                }
            }

            /// <summary>
            /// Returns the stored object, which is an ArrayList for multi-valued names, or null
            /// when the name is absent.
            /// </summary>
            public object OLookupProp(string sName)
            {
                foreach (MP mp in m_plmpProps)
                    if (String.Compare(mp.sPropName, sName)==0)
                        return mp.mpv.oValue;
                return null;
            }

            public string SLocatorForProp(string sName)
            {
                foreach (MP mp in m_plmpProps)
                    if (String.Compare(mp.sPropName, sName) == 0)
                        return mp.mpv.sLocator;
                return null;
            }
            /// <summary>
            /// Copies the matching MP struct into mpOut. Changing the copy does not change the
            /// stored entry, although reference values inside it are shared.
            /// </summary>
            public bool FLookupProp(string sName, ref MP mpOut)
            {
                foreach (MP mp in m_plmpProps)
                  if (String.Compare(mp.sPropName, sName) == 0)
                  {
                      mpOut = mp;
                      return true;
                  }
                return false;
            }

            private void Indent(int nLevel)
            {
                for (;nLevel>0;nLevel--) Console.Write("  ");
            }
            /// <summary>
            /// Prints every property with two spaces of indent per level. A nested PS is printed
            /// after "----" one level deeper. propSetType and parentPropSet have no case in the
            /// switch, so only their names are written, which also keeps the walk from climbing
            /// back to the parent set.
            /// </summary>
            public void Print(int nLevel)
            {
                foreach (MP mp in m_plmpProps)
                {
                    object o = mp.mpv.oValue;

                    int nCount = 1;
                    int n = 0;
                    ArrayList plmpASet = null;

                    if (mp.fMulti)
                    {
                        plmpASet = (ArrayList) o;
                        nCount = plmpASet.Count;
                        // For multi-valued entries, the first list value is printed before the
                        // loop. Later values are fetched at the loop's end, which stops early at a
                        // null value.
                        o = ((MPV)plmpASet[0]).oValue;
                    }

                    Indent(nLevel);
                    Console.Write("{0}: ", mp.sPropName);

                    while(true)
                    {
                        if (n>0) Console.Write("; ");

                        switch(mp.mtt)
                        {
                        case MNA.MTT.Spec_Alias:
                            ((AliasMap)o).Print();
                            break;
                        case MNA.MTT.String:
                        case MNA.MTT.Enum:
                            Console.Write("{0}", (string) o);
                            break;
                        case MNA.MTT.Boolean:
                            Console.Write("{0}", ((bool) o).ToString());
                            break;
                        case MNA.MTT.Integer:
                            Console.Write("{0}", (int) o);
                            break;
                        case MNA.MTT.Parent:
                            PS ps = (PS) o;
                            Console.WriteLine("----");
                            ps.Print(nLevel+1);
                            break;
                        }

                        if (++n >= nCount)
                            break;
                        else
                        {
                            object oT = ((MPV)plmpASet[n]).oValue;
                            if (oT == null)
                                break;
                            o = oT;
                        }
                    }

                    Console.WriteLine("");
                }
            }
        }
    }
    /// <summary>
    /// Set once by Main from -i, -d and -r. Every _sdlint instance and every recursive ProcessFile
    /// call reads them.
    /// </summary>
    public static bool fVerboseInfo = false;
    public static bool fDumpManifest = false;
    public static bool fDontRecurseManifests = false;

    // END STATICS /////////////////////////

////////// END MEMBERS ////////////

////////// METHODS ////////////
    public _sdlint()
    {
        // ProcessFile creates one instance per manifest, so each summary holds only that file's
        // messages.
        m_cr = new CR();
    }

    /// <summary>
    /// Only the root element goes through this. Child elements are checked for namespace by
    /// MNA.Match.
    /// </summary>
    public bool CheckNamespace(XmlNode node,   string sLocator)
    {
        if (node.NamespaceURI != _sNamespace)
        {
            m_cr.Error(sLocator, "Namespace for element {0} is incorrect.  Found {1}, Expecting {2}", node.Name, node.NamespaceURI, _sNamespace);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Returns the first spec whose name and namespace match. Unmatched nodes outside the signature
    /// namespace get a warning. Every path returns true, so on no match mnaRet keeps the caller's
    /// placeholder, and FProcessGenericNode relies on that.
    /// </summary>
    public bool LookupMnaMatch(MNA[] rgmna, XmlNode node,  Manifest mnfst, Manifest.PS ps, ref MNA mnaRet, string sLocator)
    {
        // Lookup the MNA rgmna which matches the node (based on name)

        foreach(MNA mna in rgmna)
            if (mna.Match(node))
            {
                mnaRet = mna;
                return true;
            }

        // To eliminate hints of the ds signature we'll elimin
        if (node.NamespaceURI != _sUriDigSig)
            mnfst.ReportWarning(sLocator, @"Unable to validate node. This element is either newer than this version of SDLint, or it is an illegal element in this context. Office will ignore this element when processing the manifest");
        // NOTE!  Return 'true' to keep the errors flowing..

        return true;
    }

    // -> Begin common helper fns
    public string SBuildXpathForNode(XmlNode node)
    {
        // Builds one step "/name[n]", where n is 1 plus the number of earlier siblings with the
        // same local name and namespace. The third solution element gives "/solution[3]". The
        // output uses node.Name, prefix included.
        XmlNode nodeSib = node.PreviousSibling;
        int cSib = 1;
        while(nodeSib != null)
        {
            if (nodeSib.LocalName == node.LocalName && nodeSib.NamespaceURI == node.NamespaceURI)
                cSib++;

            nodeSib = nodeSib.PreviousSibling;
        }

        return String.Format(@"/{0}[{1}]", node.Name, cSib);
    }

    /// <summary>
    /// Walks every child node, including comment or text nodes, which match no spec and go through
    /// the warning path. Elements are either built into child property sets or parsed and stored as
    /// leaf values. Each error is recorded without stopping the walk.
    /// </summary>
    public bool FProcessGenericNode(MNA[] rgmna, XmlNode nodeManifest, Manifest mnfst, Manifest.PS ps, string sLocatorParent)
    {
        // Iterate over the children and process their contents to build 'ps'

        // In general there won't be an argument that multiple nodes on the same level can have the
        // same tag so we do alot of the junk internally

        foreach (XmlNode nodeChild in nodeManifest.ChildNodes)
        {
            // Locators grow by one step per level, for example
            // "{a.xml}/manifest/solution[2]/file[1]".
            string sLocator = sLocatorParent + SBuildXpathForNode(nodeChild);

            // Placeholder spec. When nothing matches it stays in place, its Match fails, and the
            // leaf branch below skips the node.
            MNA mna = new MNA();
            if (LookupMnaMatch(rgmna, nodeChild, mnfst, ps, ref mna, sLocator))
            {
                // Order matters: propSetType goes first so errors raised inside the child can name
                // their container, the children are processed next, then the back link
                // parentPropSet is added, and finally the child set is stored in the parent. The
                // recursive call's result is not checked, so the walk continues with the next
                // sibling.
                if (mna.m_mtt == MNA.MTT.Parent)
                {
                    Manifest.PS psChild = new Manifest.PS();
                    // Add a string prop w. the name of this value
                    psChild.AddProp("propSetType", MNA.MTT.PropSetType, mna.m_sName, false, mnfst.m_cr, sLocator);

                    if (mna.m_rgmnaChild == null)
                    {
                        mnfst.m_cr.Warning(sLocator, "ParentNode '{0}' has no child for parsing [INTERNAL ERROR]", mna.m_sName);
                        return false;
                    }

                    FProcessGenericNode(mna.m_rgmnaChild, nodeChild, mnfst, psChild, sLocator);

                    // Add a 'parent' to the property set to make locator strings work
                    psChild.AddProp("parentPropSet", MNA.MTT.ParentProps, ps, false, mnfst.m_cr, sLocator);

                    // Add it to the parent that called this
                    ps.AddProp(mna.m_sPropName, mna.m_mtt, psChild, mna.m_fMulti, mnfst.m_cr, sLocator);
                }
                else
                    if (mna.Match(nodeChild) && mna.ParseAndValidate(nodeChild, mnfst, sLocator))
                        mna.ExecAndSave(nodeChild, mnfst, ps, sLocator);
            }
            else
                return true;
        }
        return true;
    }
    /// <summary>
    /// The root's local name must be "manifest". Its locator becomes "{file}/manifest", and the
    /// root set is tagged "manifest", which FVerifySolution checks through each solution's parent
    /// link.
    /// </summary>
    public bool ProcessManifestNode(XmlNode node, Manifest mnfst, string sLocatorIn)
    {
        // Verify that we're the 'manifest' node...
        string sLocator = sLocatorIn + "/"+node.Name;

        if (node.LocalName != "manifest")
        {
            mnfst.ReportError(sLocator, "Root node of manifest '{0}' is illegal.  Expecting 'manifest'", node.Name);
            return false;
        }

        mnfst.m_ps.AddProp("propSetType", MNA.MTT.PropSetType, "manifest", false, mnfst.m_cr, sLocator);

        // Iterate over the children..
        return FProcessGenericNode(_rgmnaManifest, node, mnfst, mnfst.m_ps, sLocator);
    }

    /// <summary>
    /// Loads the file, finds the root element, checks its namespace, builds the property tree and
    /// then runs FVerifyManifest. On any failure before verification, mnfst is set to null, and
    /// ProcessFile then skips manifestURL links.
    /// </summary>
    public bool ParseAndVerifyManifest(string sFile, out Manifest mnfst)
    {
        mnfst = new Manifest(m_cr);

        XmlDocument xmlManifest = new XmlDocument();
        // With no resolver, XmlDocument does not fetch external resources such as DTDs or entities
        // while loading.
        xmlManifest.XmlResolver = null;
        try
        {
            xmlManifest.Load(sFile);
        }
        catch (System.Exception e)
        {
            m_cr.Error("{"+sFile+"}/", "Manifest is not a valid XML file\n{0}", e.Message);
            mnfst = null;
            return false;
        }

        // Verify that the manifest is not an .NET runtime exception...
        XmlNamespaceManager mgr = new XmlNamespaceManager(xmlManifest.NameTable);
        mgr.AddNamespace("sd", _sNamespace);

        // Find the first child node with a node type that is xmlElement type.
        int         i, ic;
        XmlNode     nodeChild;

        ic = xmlManifest.ChildNodes.Count;
        nodeChild = null;

        // Finds the first element among the document's children, skipping the declaration,
        // comments and any doctype. If i reaches ic, no element was found.
        for (i=0; i<ic; i++)
        {
            nodeChild = xmlManifest.ChildNodes.Item(i);
            if (nodeChild.NodeType == XmlNodeType.Element)
            {
                // this is the one to use;
                break;
            }
        }
        if ((nodeChild == null) || i >= ic)
        {
            m_cr.Error("{"+sFile+"}/", "Manifest is not a valid XML file - no root element found\n");
            mnfst = null;
            return false;
        }

        if (!CheckNamespace(nodeChild, ""))
        {
            mnfst = null;
            return false;
        }

        // The result of the verification pass is returned. The -d dump runs even when verification
        // failed.
        if (ProcessManifestNode(nodeChild, mnfst, "{"+sFile+"}"))
        {
            bool fResult = mnfst.FVerifyManifest(mnfst.m_ps);
            if (_sdlint.fDumpManifest)
                mnfst.m_ps.Print(0);
            return fResult;
        }
        mnfst = null;
        return false;
    }
    public void ReportWarnings()
    {
        this.m_cr.ReportWarnings();
    }

    public void ReportErrors()
    {
        this.m_cr.ReportErrors();
    }

    public bool HasErrors { get { return this.m_cr.HasErrors; } }

    // END METHODS ////////////////


    /////////////// END CLASSES ///////////////


////////// STATICS ////////////
static _sdlint()
{
// The tables are built bottom-up because each parent array takes its child array as an argument.
// Building a parent before its children would store a null child list. The resulting shape is
// manifest > solution > file > registry > registryKey > keyValue.
_rgmnaRegValue = new MNA[]{
        new MNA("valueName", MNA.MTT.String, "valueName", true, false, "", false),
        new MNA("valueType", MNA.MTT.Enum, "valueType", true, false, "", new string[]{"REG_DWORD", "REG_EXPAND_SZ", "REG_SZ"}),
        new MNA("value", MNA.MTT.String, "value", false, false, "", false)};

// keyValue repeats under a key, and keyName is the value FVerifyRegistryKey checks.
_rgmnaRegKey = new MNA[]{
        new MNA("keyName", MNA.MTT.String, "keyName", true, false, "", false),
        new MNA("keyValue", MNA.MTT.Parent, "keyValue", false, true, "", _rgmnaRegValue)};

_rgmnaRegistry = new MNA[]{
        new MNA("registryKey", MNA.MTT.Parent, "registryKey", true, true, "", _rgmnaRegKey)};


// Specs for the file element. The type enum chooses the branch and the forbidden-element list in
// FVerifyFile.
_rgmnaFile = new MNA[]{
        new MNA("type", MNA.MTT.Enum, "type", true, false, "The type for this file",
            new string[] {"template", "smartTagList", "solutionList", "schema", "primaryTransform", "actionHandler",
                   "recognizer", "solutionActionHandler", "solutionRecognizer", "COMAddin",
                   "installPackage", "other", "secondaryTransform", "actionAndRecognizer",
                   "solutionActionAndRecognizer"}),
        new MNA("version", MNA.MTT.String, "version", true, false, "", false),
        new MNA("installPath", MNA.MTT.String, "installPath", false, false, "", false),
        new MNA("filePath", MNA.MTT.String, "filePath", true, false, "", false),
        new MNA("application", MNA.MTT.String, "application", false, true, "", false),
        new MNA("CLSID", MNA.MTT.String, "CLSID", false, false, "", false),
        new MNA("CLSNAME", MNA.MTT.String, "CLSNAME", false, false, "", false),
        new MNA("PROGID", MNA.MTT.String, "PROGID", false, false, "", false),
        new MNA("regsvr32", MNA.MTT.Boolean, "regsvr32", false, false, ""),
        new MNA("runFromServer", MNA.MTT.Boolean, "runFromServer", false, false, ""),
        new MNA("templateID", MNA.MTT.String, "templateID", false, false, "", false),
        new MNA("managed", MNA.MTT.Boolean, "managed", false, false, ""),
        new MNA("registry", MNA.MTT.Parent, "registry", false, true, "", _rgmnaRegistry)};

// alias is required and stored as a single AliasMap, filled by one Spec_Alias entry per element.
_rgmnaSolution = new MNA[]{
        new MNA("solutionID", MNA.MTT.String, "solutionID", true, false, "The unique ID for this solution", false),
        new MNA("type", MNA.MTT.Enum, "type", true, false, "This is the type of the solution",
            new string[] {"smartDocument", "schema", "transform", "other"}),
        new MNA("alias", MNA.MTT.Spec_Alias, "alias", true, false, "Alternate names for this solution"),
        new MNA("documentSpecific", MNA.MTT.Boolean, "documentSpecific", false, false, "Is this solution specific for a namespace? By default, smartdocs *are* documentSpecific."),
        new MNA("context", MNA.MTT.String, "context", false, false, "What is the context for this solution (eg: for an XSLT, this is the namespace that the XSLT *generates*", false),
        new MNA("targetApplication", MNA.MTT.String, "targetApplication", false, true, "", false),
        new MNA("layout", MNA.MTT.Enum, "layout", false, false, "the default layout for this solution -- LTR or RTL", new string[] {"RTL","LTR"}),
        new MNA("file", MNA.MTT.Parent, "file", false, true, "files that need to be installed for this solution", _rgmnaFile)};


// Root specs. Only version is required; uri falls back to the default value during verification.
_rgmnaManifest =new MNA[]{
        new MNA("uri", MNA.MTT.String, "uri", false, false, "The namespace that this manifest is installing components for.", false),
        new MNA("version", MNA.MTT.String, "version", true, false, "The version for this manifest.", false ),
        new MNA("updateFrequency", MNA.MTT.Integer, "updateFrequency", false, false,
                "Number of seconds before automatically checking the <manifestURL> for an update.  '0' means 'no update'"),
        new MNA("manifestURL", MNA.MTT.String, "manifestURL", false, true, "Chain to another manifest to install", false),
        new MNA("signedSrcRoot", MNA.MTT.String, "signedSrcRoot", false, false, "All files underneath this location will be 'trusted'.  Any relative file paths not under this root will not be trusted unless they are on an Intranet or Trusted site.", false),
        new MNA("solution", MNA.MTT.Parent, "solution", false, true, "Generic 'solution' container; includes files, schemas, etc.", _rgmnaSolution)};
}

    public static MNA[] _rgmnaRegValue;
    public static MNA[] _rgmnaRegKey;
    public static MNA[] _rgmnaRegistry;
    public static MNA[] _rgmnaFile;
    public static MNA[] _rgmnaSolution;
    public static MNA[] _rgmnaManifest;

    static private void Usage()
    {
        Console.WriteLine("Usage: sdLint [-d] [-i] [-r] manifest1.xml [manifest2.xml ...]");
        Console.WriteLine("-d\tDump the parsed manifest properties to the console");
        Console.WriteLine("-i\tShow info messages as the parse proceeds (very verbose)");
        Console.WriteLine("-r\tDo NOT recurse manifest links");
    }

    /// <summary>
    /// Absolute paths or URLs already processed in this run. It is static, so the recursive calls
    /// share it.
    /// </summary>
    static System.Collections.ArrayList plsProcessed;
    /// <summary>
    /// A value with "://" after its first two characters is kept as given. Any other value becomes
    /// an absolute path, so "a.xml" and ".\a.xml" count as the same file.
    /// </summary>
    static public void ProcessFile(string sFile)
    {
        // Make absopath before recording for later use...
        string sAbsFile = sFile.IndexOf("://") > 1 ? sFile : Path.GetFullPath(sFile);
        // Files are compared by full path, and URLs as given, with case ignored. This stops cyclic
        // manifestURL links from recursing without end. Relative links resolve against the
        // current directory, not the linking manifest's folder.
        if (plsProcessed == null) plsProcessed = new ArrayList();

        foreach (string se in plsProcessed)
            if(String.Compare(se, sAbsFile, true)==0)
            {
                System.Console.WriteLine("Skipping manifest file {0}.... Already processed...", sFile);
                System.Console.WriteLine();
                return;
            }
                // The file is marked before it is verified, so a manifest that links to itself is
                // skipped on the recursive call.
                plsProcessed.Add(sAbsFile);

        System.Console.WriteLine("Verifying manifest file {0}...", sFile);
        System.Console.WriteLine();

        _sdlint    sdlint = new _sdlint();
        Manifest   mnfst;
        // Success needs both a true result and no recorded errors. Warnings alone do not change
        // the outcome.
        if (sdlint.ParseAndVerifyManifest(sFile, out mnfst) && !sdlint.HasErrors)
          MsgWriter.WriteMessage("", "Verification complete!  Manifest '"+sFile+"' is internally consistent.", 0, ConsoleColor.Green|ConsoleColor.Intensified, ConsoleColor.Green|ConsoleColor.Intensified);
        else
          MsgWriter.WriteMessage("", "Verification complete!  Manifest '"+sFile+"' has errors.", 0, ConsoleColor.Red|ConsoleColor.Intensified,  ConsoleColor.Blue|ConsoleColor.Green|ConsoleColor.Red|ConsoleColor.Intensified|ConsoleColor.RedBG|ConsoleColor.IntensifiedBG|ConsoleColor.Underline);

        System.Console.WriteLine();
        System.Console.WriteLine("Summary of Warnings & Errors");
        System.Console.WriteLine("============================");

        sdlint.ReportWarnings();
        sdlint.ReportErrors();

        // Links are followed whenever the tree was built, even if verification found errors. Each
        // linked manifest's whole output, including its own links, prints after this file's
        // summary, depth-first.
        if (mnfst != null && !fDontRecurseManifests)
        {
            // Recurse into manifest links..
            ArrayList ml = (ArrayList) mnfst.m_ps.OLookupProp("manifestURL");
            if (ml != null)
              {
              MsgWriter.WriteMessage("", "Manifest '"+sFile+"' has links to other manifests.  Processing those links...", 0, 0, ConsoleColor.Blue|ConsoleColor.Intensified);
              System.Console.WriteLine();
              foreach (Manifest.MPV mpvMan in ml)
                  {
                  string s = (string) mpvMan.oValue;
                  ProcessFile(s);
                  }
             }
        }
    }

    // main for standalone
    [STAThread]
    static public void Main(string[] args)
    {
        // Called before any color is read or set.
        ConsoleEx.Initialize();
        int cArgsProcessed = 0;
        // Options are read only before the first argument that does not start with '-'. Only the
        // character after '-' counts, so "-ix" acts as "-i". A lone "-" or an unknown letter
        // prints usage and exits.
        while (cArgsProcessed<args.Length)
          if (args[cArgsProcessed].Length > 0 && args[cArgsProcessed][0] == '-')
          {
          switch (args[cArgsProcessed].Length > 1 ? args[cArgsProcessed][1] : '-')
          {
                case 'i': fVerboseInfo = true; break;
                case 'd': fDumpManifest = true; break;
                case 'r': fDontRecurseManifests = true; break;
                default: Usage(); return;
          }
          cArgsProcessed++;
          }
          else
            break;

        // With no file arguments left, only the usage text is printed.
        if (cArgsProcessed >= args.Length)
            Usage();
        else
        {
            ConsoleColor coSaved = ConsoleEx.Color;
            try
            {
                ConsoleEx.Color = ConsoleColor.Blue|ConsoleColor.Intensified;
                System.Console.WriteLine("sdLint: Smart Document manifest integrity checker, version 1.0");
                System.Console.WriteLine();
                ConsoleEx.Color = coSaved;

                // Continues from the first non-option argument and processes the files in the
                // order given.
                for (/* nothing - see above */; cArgsProcessed<args.Length; cArgsProcessed++)
                {
                    string sFile = args[cArgsProcessed];
                    ProcessFile(sFile);
                }
            }
            catch(System.Exception)
            {
                // Any exception stops processing of the remaining files. The saved color is
                // restored here and again in finally.
                ConsoleEx.Color = coSaved;
                System.Console.WriteLine("Fatal internal error encountered.");
            }
            finally
            {
                ConsoleEx.Color = coSaved;
            }
        }
    }
} // class _sdlint

} // namespace sdlint
