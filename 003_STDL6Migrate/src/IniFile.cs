using System;
using System.Collections.Generic;
using System.IO;

namespace STDL6Migrate
{

	/// <summary>
	/// Reads and writes one ini file in managed code, the way the Windows profile calls do: section
	/// and key names match case-insensitively, and anything missing reads as "".
	/// </summary>
	public class IniFile
	{

		private readonly string sPath;

		public IniFile(string INIPath)
		{
			sPath = INIPath;
		}

		/// <summary>
		/// Replaces the key's value in place, or adds the key at the end of its section, or adds the
		/// section at the end of the file. Every other line is left as it was.
		/// </summary>
		public void IniWriteValue(string Section, string Key, string Value)
		{
			List<string> lines = ReadLines();
			string sLine = Key + "=" + Value;
			int iSection = FindSection(lines, Section);

			if (iSection < 0)
			{
				lines.Add("[" + Section + "]");
				lines.Add(sLine);
			}
			else
			{
				int iEnd = SectionEnd(lines, iSection);
				int iKey = FindKey(lines, iSection, iEnd, Key);

				if (iKey < 0)
				{
					lines.Insert(iEnd, sLine);
				}
				else
				{
					lines[iKey] = sLine;
				}
			}

			File.WriteAllLines(sPath, lines);
		}

		/// <summary>
		/// Returns the text after the key's first '=', without surrounding spaces.
		/// </summary>
		public string IniReadValue(string Section, string Key)
		{
			List<string> lines = ReadLines();
			int iSection = FindSection(lines, Section);

			if (iSection < 0)
			{
				return "";
			}

			int iKey = FindKey(lines, iSection, SectionEnd(lines, iSection), Key);

			return iKey < 0 ? "" : lines[iKey].Substring(lines[iKey].IndexOf('=') + 1).Trim();
		}

		private List<string> ReadLines()
		{
			return File.Exists(sPath) ? new List<string>(File.ReadAllLines(sPath)) : new List<string>();
		}

		/// <summary>
		/// The name between the brackets of a section header, or null for any other line.
		/// </summary>
		private static string SectionName(string sLine)
		{
			string sTrimmed = sLine.Trim();
			int iClose = sTrimmed.IndexOf(']');

			return sTrimmed.StartsWith("[") && iClose > 0 ? sTrimmed.Substring(1, iClose - 1).Trim() : null;
		}

		private static int FindSection(List<string> lines, string Section)
		{
			return lines.FindIndex(l => string.Equals(SectionName(l), Section, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>
		/// The index after the section's last non-blank line.
		/// </summary>
		private static int SectionEnd(List<string> lines, int iSection)
		{
			int iNext = lines.FindIndex(iSection + 1, l => SectionName(l) != null);
			int iEnd = iNext < 0 ? lines.Count : iNext;

			while (iEnd > iSection + 1 && lines[iEnd - 1].Trim() == "")
			{
				iEnd--;
			}

			return iEnd;
		}

		private static int FindKey(List<string> lines, int iSection, int iEnd, string Key)
		{
			return lines.FindIndex(iSection + 1, iEnd - iSection - 1, l => l.IndexOf('=') >= 0 && string.Equals(l.Substring(0, l.IndexOf('=')).Trim(), Key, StringComparison.OrdinalIgnoreCase));
		}

	}

}
