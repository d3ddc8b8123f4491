// Stand-in for Word, for the Word plug-in (PrideTroSearch.WordContent) on machines without Word.
// It holds only what the plug-in calls: open a document, tell its format, save it in another
// format and close it. In this stand-in the old document format is plain text, one paragraph a
// line; the package format is a minimal WordprocessingML package whose word/document.xml holds
// one paragraph per line.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Text;
using System.Xml;

namespace Microsoft.Office.Interop.Word
{
    public enum WdSaveFormat
    {
        wdFormatDocument = 0,
        wdFormatXMLDocument = 12,
        wdFormatDocumentDefault = 16
    }

    public class ApplicationClass
    {
        private Documents documents = new Documents();

        public Documents Documents
        {
            get { return documents; }
        }
    }

    public class Documents
    {
        /// <summary>
        /// Opens the document named by the first argument; the other fifteen are Word's options.
        /// </summary>
        public Document Open(ref object FileName, ref object ConfirmConversions, ref object ReadOnly,
            ref object AddToRecentFiles, ref object PasswordDocument, ref object PasswordTemplate,
            ref object Revert, ref object WritePasswordDocument, ref object WritePasswordTemplate,
            ref object Format, ref object Encoding, ref object Visible, ref object OpenAndRepair,
            ref object DocumentDirection, ref object NoEncodingDialog, ref object XMLTransform)
        {
            return new Document((string)FileName);
        }
    }

    public class Document
    {
        private const string WordNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
        private static readonly Uri DocumentUri = new Uri("/word/document.xml", UriKind.Relative);

        private List<string> paragraphs = new List<string>();
        private int saveFormat;

        public Document(string Path)
        {
            if (IsPackage(Path))
            {
                saveFormat = (int)WdSaveFormat.wdFormatXMLDocument;
                using (Package package = Package.Open(Path, FileMode.Open, FileAccess.Read))
                {
                    XmlDocument xml = new XmlDocument();
                    using (Stream stream = package.GetPart(DocumentUri).GetStream(FileMode.Open, FileAccess.Read))
                    {
                        xml.Load(stream);
                    }
                    XmlNamespaceManager ns = new XmlNamespaceManager(xml.NameTable);
                    ns.AddNamespace("w", WordNamespace);
                    foreach (XmlNode p in xml.SelectNodes("//w:p", ns))
                    {
                        StringBuilder text = new StringBuilder();
                        foreach (XmlNode t in p.SelectNodes(".//w:t", ns))
                        {
                            text.Append(t.InnerText);
                        }
                        paragraphs.Add(text.ToString());
                    }
                }
            }
            else
            {
                saveFormat = (int)WdSaveFormat.wdFormatDocument;
                paragraphs.AddRange(File.ReadAllLines(Path));
            }
        }

        /// <summary>
        /// The format the document was opened in.
        /// </summary>
        public int SaveFormat
        {
            get { return saveFormat; }
        }

        /// <summary>
        /// Saves under the first argument in the format of the second; the others are Word's options.
        /// </summary>
        public void SaveAs(ref object FileName, ref object FileFormat, ref object LockComments,
            ref object Password, ref object AddToRecentFiles, ref object WritePassword,
            ref object ReadOnlyRecommended, ref object EmbedTrueTypeFonts, ref object SaveNativePictureFormat,
            ref object SaveFormsData, ref object SaveAsAOCELetter, ref object Encoding,
            ref object InsertLineBreaks, ref object AllowSubstitutions, ref object LineEnding,
            ref object AddBiDiMarks)
        {
            string path = (string)FileName;
            WdSaveFormat format = (WdSaveFormat)Convert.ToInt32(FileFormat);
            if (format == WdSaveFormat.wdFormatDocumentDefault || format == WdSaveFormat.wdFormatXMLDocument)
            {
                WritePackage(path);
            }
            else
            {
                File.WriteAllLines(path, paragraphs.ToArray());
            }
        }

        public void Close(ref object SaveChanges, ref object OriginalFormat, ref object RouteDocument)
        {
        }

        private void WritePackage(string Path)
        {
            // Written on one line, as the plug-in reads paragraphs with a single-line pattern.
            StringBuilder xml = new StringBuilder();
            xml.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?><w:document xmlns:w=\"" + WordNamespace + "\"><w:body>");
            foreach (string paragraph in paragraphs)
            {
                xml.Append("<w:p><w:r><w:t xml:space=\"preserve\">" + System.Security.SecurityElement.Escape(paragraph) + "</w:t></w:r></w:p>");
            }
            xml.Append("</w:body></w:document>");
            using (Package package = Package.Open(Path, FileMode.Create))
            {
                PackagePart part = package.CreatePart(DocumentUri,
                    "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml");
                using (StreamWriter writer = new StreamWriter(part.GetStream(FileMode.Create, FileAccess.Write)))
                {
                    writer.Write(xml.ToString());
                }
                package.CreateRelationship(DocumentUri, TargetMode.Internal,
                    "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument");
            }
        }

        private static bool IsPackage(string Path)
        {
            byte[] begin = new byte[2];
            using (FileStream stream = new FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                stream.Read(begin, 0, 2);
            }
            return begin[0] == 'P' && begin[1] == 'K';
        }
    }
}
