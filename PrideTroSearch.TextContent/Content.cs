using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace PrideTro.Search
{
	public class Content
	{
		private string strFilter = @".*";
		private string strDesc = "All files";
		private string strContainer = @"Windows";
		private bool boolIsDefault = true;

		public Content() { }

		public string Filter
		{
			get { return strFilter; }
		}

		public string Description
		{
			get { return strDesc; }
		}

		public string Container
		{
			get { return strContainer; }
		}

		public bool IsDefault
		{
			get { return boolIsDefault; }
		}

		public bool IsValid(string Path)
		{
			// Every path is accepted, in line with the ".*" filter.
			return true;
		}

		public string[] GetContent(string Path)
		{
			List<string> elements = new List<string>();
			FileStream fs = new FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.Read);
			try
			{
				// Encoding.Default is the system ANSI code page unless the document starts with a
				// byte order mark; the writer uses the encoding read, so unchanged text keeps its bytes.
				StreamReader sr = new StreamReader(fs, Encoding.Default);
				elements.Add(sr.ReadToEnd());
				sr.Close();
			}
			catch (Exception ex) { fs.Close(); throw ex; }
			return elements.ToArray();
		}

		public int[] FindContent(string Path, Regex Re, string[] Content)
		{
			// Content[0] is the whole file text read by GetContent, so the result always has one
			// count; an empty file gives 0.
			int[] result = new int[] { Re.Matches(Content[0]).Count };
			return result;
		}

		public void ReplaceContent(string Path, Regex Re, string[] Content, int[] MatchCounts, string Replacement)
		{
			// The encoding is read as GetContent read it, before FileMode.Create empties the file.
			StreamReader sr = new StreamReader(Path, Encoding.Default, true);
			sr.Peek();
			Encoding enc = sr.CurrentEncoding;
			sr.Close();
			Stream fs = new FileStream(Path, FileMode.Create, FileAccess.Write);
			StreamWriter sw = new StreamWriter(fs, enc);
			// The replacement is computed before writing, but FileMode.Create has already emptied
			// the file, so a failure here leaves it blank.
			string fin = Re.Replace(Content[0], Replacement);
			sw.Write(fin);
			sw.Close();
			fs.Close();
		}
	}
}
