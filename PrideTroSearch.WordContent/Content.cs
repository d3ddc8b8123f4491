/*
 * Searches and replaces text in Word documents by editing the main WordprocessingML part,
 * word/document.xml, as a string with regular expressions. GetContent splits that part into a
 * template, where each paragraph body becomes a [#pp#] placeholder, followed by the paragraph
 * bodies. FindContent counts matches per paragraph and keeps a run-merged form of each matching
 * paragraph. ReplaceContent then rewrites those paragraphs, reassembles the part and saves it. The
 * string array and the match counts pass between these calls by index, with index 0 holding the
 * template. Files in older formats can be copied to the default format through Word automation
 * with ConvertFormat, and RestoreFormat saves them back in the recorded format.
 */
using System;
using System.IO;
using System.IO.Packaging;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;
using System.Security.Permissions;
using System.Collections.Generic;
using Microsoft.Win32.SafeHandles;
using Microsoft.Office.Interop.Word;

namespace PrideTro.Search
{
  public class Content
  {
    /**
    * Strings defining the extensions that this plugin can read and write files of
    * and the file choosers description
    */
    private string strFilter = ".doc,.docx";
    private string strDesc = "Word document";
    private string strContainer = "Windows";
    private bool boolIsDefault = false;
    /// <summary>
    /// Stays null when Word cannot be started, because the constructor swallows the failure;
    /// ConvertFormat and RestoreFormat then fail inside their try blocks and report -1 or false.
    /// </summary>
    private Microsoft.Office.Interop.Word.ApplicationClass wordApp;

    /**
    * Permits external code to determine which files this plugin can handle
    * @return The file extensions this plugin can handle of the form ".xxx"
    */
    public string Filter
    {
      get { return strFilter; }
    }

    /**
    * Permits external code to determine what the file chooser should describe as being opened by this plugin
    * @return A string describing the format of the file the code can handle
    */
    public string Description
    {
      get { return strDesc; }
    }

    /**
    * Permits external code to determine which platform this plugin depends on
    * @return A string naming the platform
    */
    public string Container
    {
      get { return strContainer; }
    }
     
    public bool IsDefault
    {
      get { return boolIsDefault; }
      set { boolIsDefault = value; }
    }

    public Content()
    {
      try
      {
        wordApp = new Microsoft.Office.Interop.Word.ApplicationClass();
      }
      catch (Exception e)
      {
      }
    }

    /// <summary>
    /// A missing or locked file throws from the FileStream constructor, before the try, so that
    /// error is not rewrapped; a file that is not a package or has no document part is reported as
    /// the single "newer format" exception.
    /// </summary>
    private string GetDocument(string Path)
    {
      string strGet = "";
      FileStream fileStream = new FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.Read);
      try
      {
        string partUriDocument = "word/document.xml";
        Uri uriDocument = PackUriHelper.CreatePartUri(new Uri(partUriDocument, UriKind.Relative));
        ZipPackage packageFile = (ZipPackage)Package.Open(fileStream);
        PackagePart documentPart = packageFile.GetPart(uriDocument);
        Stream stream = documentPart.GetStream(FileMode.Open, FileAccess.Read);
        // The part is read as UTF-8, the encoding of WordprocessingML parts; ReplaceContent writes
        // back with the same encoding.
        StreamReader streamReader = new StreamReader(stream, Encoding.UTF8);
        strGet = streamReader.ReadToEnd();
        streamReader.Close();
        stream.Close();
        packageFile.Close();
        fileStream.Close();
      }
      catch (Exception e)
      {
        fileStream.Close();
        throw (new Exception("Please save in newer format."));
      }
      return strGet;
    }

    /// <summary>
    /// For a part "&lt;w:p&gt;X&lt;/w:p&gt;&lt;w:p w:rsidR="1"&gt;Y&lt;/w:p&gt;" the result is
    /// ["&lt;w:p&gt;[#pp#]&lt;/w:p&gt;&lt;w:p w:rsidR="1"&gt;[#pp#]&lt;/w:p&gt;", "X", "Y"].
    /// </summary>
    public string[] GetContent(string Path)
    {
      List<string> lParts = new List<string>();
      lParts.Add(GetDocument(Path));
      StripParagraphs(lParts);
      return lParts.ToArray();
    }

    private void StripParagraphs(List<string> lParts)
    {
      // The lazy body stops at the first closing tag, and because . excludes newlines by default a
      // paragraph must sit on one line; <w:pPr> does not match, since the tag name must be
      // followed by a space or >.
      Regex reTemplate = new Regex(@"(\<w\:p)( [^\>]*)?(\>)(.*?)(\<\/w\:p\>)");
      MatchCollection matches = reTemplate.Matches(lParts[0]);
      for (int i = 0; i < matches.Count; i++)
      {
        lParts.Add(matches[i].Groups[4].Value);
      }
      // Opening and closing tags stay in the template, so Reconstruct can put the bodies back in
      // match order.
      lParts[0] = reTemplate.Replace(lParts[0], @"$1$2$3[#pp#]$5");
    }

    public string[] GetText(string Content)
    {
      List<string> lParts = new List<string>();
      lParts.Add(Content);
      StripText(lParts);
      return lParts.ToArray();
    }

    private void StripText(List<string> lParts)
    {
      // Merging runs first lets a word split across differently formatted runs be matched as one
      // piece of text.
      lParts[0] = RemoveFormatting(lParts[0]);
      Regex reTemplate = new Regex(@"(\<w\:t)( [^\>]*)?(\>)(.*?)(\<\/w\:t\>)");
      MatchCollection matches = reTemplate.Matches(lParts[0]);
      for (int i = 0; i < matches.Count; i++)
      {
        lParts.Add(matches[i].Groups[4].Value);
      }
      lParts[0] = reTemplate.Replace(lParts[0], @"$1$2$3[#pt#]$5");
    }

    /// <summary>
    /// Turns breaks into CRLF and drops every other tag, so "a&amp;amp;b&lt;w:br/&gt;c" becomes
    /// "a&amp;b", CRLF, "c".
    /// </summary>
    private string RemoveNoise(string Part)
    {
      string strPart = Part;
      Regex reTemplate = new Regex(@"\<w\:br[^\>]*\/\>");
      strPart = reTemplate.Replace(strPart, "\r\n");
      reTemplate = new Regex(@"\<[^\>]*\>");
      strPart = reTemplate.Replace(strPart, "");
      // Entity references such as &amp; are turned back into characters before matching.
      return (XmlDecode(strPart));
    }

    /// <summary>
    /// Joins each stretch of adjacent runs into one text element, keeping only the first run's
    /// formatting:
    /// "&lt;w:r&gt;&lt;w:t&gt;Hel&lt;/w:t&gt;&lt;/w:r&gt;&lt;w:r&gt;&lt;w:rPr&gt;&lt;w:b/&gt;&lt;/w:rPr&gt;&lt;w:t&gt;lo&lt;/w:t&gt;&lt;/w:r&gt;"
    /// becomes "&lt;w:r&gt;&lt;w:t&gt;Hello&lt;/w:t&gt;&lt;/w:r&gt;".
    /// </summary>
    private string RemoveFormatting(string Template)
    {
      string strTemplate = Template;
      Regex reTemplate = new Regex(@"\<\/w\:r\>\<w\:r( [^\>]*)?\>(\<w\:rPr( [^\>]*)?(\>)(.*?)\<\/w\:rPr\>)?");
      strTemplate = reTemplate.Replace(strTemplate, "");
      // Moves breaks that follow a text element inside it, so "</w:t><w:br/>" becomes
      // "<w:br/></w:t>" and RemoveNoise later sees them as line breaks in the text.
      reTemplate = new Regex(@"\<\/w\:t\>((\<w\:br\/\>)*)?");
      strTemplate = reTemplate.Replace(strTemplate, "$1</w:t>");
      reTemplate = new Regex(@"\<\/w\:t\>\<w\:t( [^\>]*)?\>");
      strTemplate = reTemplate.Replace(strTemplate, "");
      return strTemplate;
    }

    /// <summary>
    /// Runs after XmlEncode so the inserted tags are not escaped.
    /// </summary>
    private string AddBreakTags(string Part)
    {
      string strPart = Part;
      Regex reReplace = new Regex(@"\r\n");
      strPart = reReplace.Replace(strPart, "<w:br />");
      return strPart;
    }

    /// <summary>
    /// Rewrites the caller's array in place; index 0, the template, is skipped and its count stays
    /// 0. Matches are counted per text element, so a match cannot span two of them.
    /// </summary>
    public int[] FindContent(string Path, Regex Re, string[] Content)
    {
      int[] lMatchCounts = new int[Content.Length];
      for (int i = 1; i < Content.Length; i++)
      {
        string strReplace = Content[i];
        string[] lParts = GetText(Content[i]);
        for (int j = 1; j < lParts.Length; j++)
        {
          lMatchCounts[i] += Re.Matches(RemoveNoise(lParts[j])).Count;
        }
        // Paragraphs without a match get their original markup back, keeping their formatting;
        // matching ones keep the run-merged form that ReplaceContent expects.
        if (lMatchCounts[i] == 0)
        {
          Content[i] = strReplace;
        }
        else
        {
          Content[i] = Reconstruct(lParts, "pt");
        }
      }
      return lMatchCounts;
    }

    /// <summary>
    /// Expects Content and MatchCounts from FindContent on the same array; any exception, including
    /// from the package or the pattern, makes the result false.
    /// </summary>
    public bool ReplaceContent(string Path, Regex Re, string[] Content, int[] MatchCounts, string Replacement)
    {
      bool boolSuccess = false;
      try
      {
        ZipPackage packageFile = (ZipPackage)Package.Open(Path, FileMode.Open);
        string partUriDocument = "word/document.xml";
        Uri uriDocument = PackUriHelper.CreatePartUri(new Uri(partUriDocument, UriKind.Relative));
        PackagePart documentPart = packageFile.GetPart(uriDocument);
        // FileMode.Create discards the part's old content, so the whole part is written again from
        // Content.
        Stream stream = documentPart.GetStream(FileMode.Create, FileAccess.Write);
        TextWriter streamWriter = new StreamWriter(stream, new UTF8Encoding(false));
        string strTemplate = Content[0];
        for (int i = 1; i < Content.Length; i++)
        {
          if (MatchCounts[i] > 0)
          {
            string[] lParts = GetText(Content[i]);
            for (int j = 1; j < lParts.Length; j++)
            {
              // Replacement works on the decoded text, then the result is escaped and its line
              // breaks become break tags again.
              lParts[j] = Re.Replace(RemoveNoise(lParts[j]), Replacement);
              lParts[j] = AddBreakTags(XmlEncode(lParts[j]));
            }
            Content[i] = Reconstruct(lParts, "pt");
          }
        }
        stream.Position = 0;
        // Fills the template in place, so Content[0] ends up holding the whole document.
        streamWriter.Write(Reconstruct(Content, "pp"));
        streamWriter.Close();
        stream.Close();
        packageFile.Close();
        boolSuccess = true;
      }
      catch
      {
      }
      return boolSuccess;
    }

    /// <summary>
    /// Each pass fills the first remaining placeholder; the offset 6 is the length of "[#" plus a
    /// two-letter name plus "#]". Parts[0] is changed in place, so an array can be rebuilt once
    /// only; if a placeholder is missing, IndexOf gives -1 and Substring throws.
    /// </summary>
    private string Reconstruct(string[] Parts, string Placeholder)
    {
      int nPosition;
      for (int i = 1; i < Parts.Length; i++)
      {
        nPosition = Parts[0].IndexOf("[#" + Placeholder + "#]");
        Parts[0] = Parts[0].Substring(0, nPosition)
              + Parts[i] + Parts[0].Substring(nPosition + 6);
      }
      return Parts[0];
    }

    /// <summary>
    /// WriteString escapes &amp;, &lt; and &gt;, so decoded text can be put back between tags.
    /// </summary>
    private string XmlEncode(string Input)
    {
      string strOut = Input;
      StringBuilder sb = new StringBuilder(strOut.Length);
      XmlWriterSettings xws = new XmlWriterSettings();
      xws.ConformanceLevel = ConformanceLevel.Fragment;
      XmlWriter xw = XmlWriter.Create(sb, xws);
      xw.WriteString(strOut);
      xw.Close();
      strOut = sb.ToString();
      return strOut;
    }

    /// <summary>
    /// Wrapping the input in an element lets the parser resolve entity references, and InnerText
    /// returns the decoded text; input that is not well-formed XML throws.
    /// </summary>
    private string XmlDecode(string Input)
    {
      XmlDocument xDocument = new XmlDocument();
      xDocument.LoadXml("<xd><i>" + Input + "</i></xd>");
      return xDocument.SelectSingleNode("xd/i").InnerText;
    }

    /// <summary>
    /// True only when the file starts with "PK", the zip signature, so a .docx passes and a binary
    /// .doc fails; a file open elsewhere fails under FileShare.None and also gives false.
    /// </summary>
    public bool IsValid(string Path)
    {
      bool boolSuccess = false;

      try
      {
        FileStream fileStream = new FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.None);
        char[] charArrayPfh = "PK".ToCharArray();
        char[] charArrayFile = new Char[2];

        TextReader readStream = new StreamReader(fileStream);
        readStream.Read(charArrayFile, 0, 2);
        fileStream.Close();

        boolSuccess = charArrayPfh[0] == charArrayFile[0] && charArrayPfh[1] == charArrayFile[1];
      }
      catch
      {
      }

      return boolSuccess;
    }
    /// <summary>
    /// Returns the document's original SaveFormat for later use by RestoreFormat, or -1 on failure;
    /// the copy at TempPath is in Word's default format so that GetContent can read it.
    /// </summary>
    public object ConvertFormat(string Path, string TempPath)
    {
      object lngFormat;
      try
      {
        object oDocument = Path;
        object oTemp = TempPath;
        object oMissing = System.Reflection.Missing.Value;
        object wdSaveFormatDefault = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocumentDefault;
        Microsoft.Office.Interop.Word.Document doc = wordApp.Documents.Open(
         ref oDocument, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing);
        lngFormat = doc.SaveFormat;
        doc.SaveAs(ref oTemp, ref wdSaveFormatDefault, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing);
        doc.Close(ref oMissing, ref oMissing, ref oMissing);
      }
      catch
      {
        lngFormat = -1;
      }
      return lngFormat;
    }

    /// <summary>
    /// Overwrites the file at Path in the given format, which is expected to be the value that
    /// ConvertFormat returned.
    /// </summary>
    public bool RestoreFormat(string Path, object Format)
    {
      bool boolSuccess = false;
      try
      {
        object oDocument = Path;
        object oTemp = Path;
        object oMissing = System.Reflection.Missing.Value;
        object wdSaveFormat = (Microsoft.Office.Interop.Word.WdSaveFormat)Format;
        Microsoft.Office.Interop.Word.Document doc = wordApp.Documents.Open(
         ref oDocument, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing);
        doc.SaveAs(ref oTemp, ref wdSaveFormat, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing,
         ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing, ref oMissing);
        doc.Close(ref oMissing, ref oMissing, ref oMissing);
        boolSuccess = true;
      }
      catch
      {
      }
      return boolSuccess;
    }
  }
}
