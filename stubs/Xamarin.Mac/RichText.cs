// Stand-in for the macOS host: attributed strings with a small RTF reader and a Cocoa-style RTF writer.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Foundation
{
	public class NSAttributedString : NSObject
	{
		// Per character: 1 bold, 2 italic, 4 underline, 8 strike; bits 4-5 paragraph alignment (0 left, 1 centre, 2 right, 3 justified).
		internal const int B = 1, I = 2, U = 4, S = 8;
		internal string Text = "";
		internal List<int> Fmt = new List<int>();

		public NSAttributedString() { }
		public NSAttributedString(string str) { Text = str ?? ""; Fmt = new List<int>(new int[Text.Length]); }

		public override string ToString() { return Text; }

		public static NSAttributedString CreateWithRTF(NSData rtfData, out NSDictionary docAttributes)
		{
			docAttributes = new NSDictionary();
			// Only the text, bold, italic, underline, strike-through and paragraph alignment
			// survive; fonts, sizes and colours are dropped, and docAttributes stays empty, unlike
			// Cocoa's RTF reader.
			return Rtf.Read(rtfData == null ? "" : Encoding.Latin1.GetString(rtfData.Bytes));
		}

		public static NSAttributedString CreateWithHTML(NSData htmlData, out NSDictionary docAttributes)
		{
			docAttributes = new NSDictionary();
			// Tags are stripped and entities decoded, so all HTML formatting is lost, including
			// the line breaks of block elements, whereas AppKit renders the HTML into styled text.
			string s = System.Text.RegularExpressions.Regex.Replace(htmlData?.ToString() ?? "", "<[^>]*>", "");
			return new NSAttributedString(System.Net.WebUtility.HtmlDecode(s));
		}
	}

	public class NSMutableAttributedString : NSAttributedString
	{
		public NSMutableAttributedString() { }

		public void SetString(NSAttributedString attrString)
		{
			if (attrString == null) throw new ArgumentNullException(nameof(attrString));
			Text = attrString.Text;
			Fmt = new List<int>(attrString.Fmt);
		}
	}

	internal static class Rtf
	{
		static readonly Encoding Cp1252;
		static readonly Dictionary<char, byte> Cp1252High = new Dictionary<char, byte>();

		static Rtf()
		{
			Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
			Cp1252 = Encoding.GetEncoding(1252);
			for (int b = 0x80; b <= 0xFF; b++)
			{
				string c = Cp1252.GetString(new[] { (byte)b });
				if (c[0] != '\uFFFD' && !Cp1252High.ContainsKey(c[0])) Cp1252High[c[0]] = (byte)b;
			}
		}

		static readonly HashSet<string> SkipDestinations = new HashSet<string> { "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "listtable", "listoverridetable", "themedata", "latentstyles", "xmlnstbl", "generator", "object" };

		public static NSAttributedString Read(string rtf)
		{
			if (rtf == null || !rtf.TrimStart().StartsWith("{\\rtf")) return null;
			var text = new StringBuilder();
			var fmt = new List<int>();
			var stack = new Stack<(int fmt, int uc, bool skip)>();
			int cur = 0, uc = 1, paraStart = 0, toSkip = 0;
			bool skip = false, groupStart = false;

			void Emit(string s)
			{
				foreach (char c in s)
				{
					if (toSkip > 0) { toSkip--; continue; }
					if (skip) continue;
					text.Append(c); fmt.Add(cur);
					if (c == '\n' || c == '\f') EndPara();
				}
			}
			void EndPara()
			{
				for (int k = paraStart; k < fmt.Count; k++) fmt[k] = (fmt[k] & 15) | (cur & 48);
				paraStart = fmt.Count;
			}

			int i = 0;
			while (i < rtf.Length)
			{
				char c = rtf[i];
				if (c == '{') { stack.Push((cur, uc, skip)); groupStart = true; i++; continue; }
				if (c == '}')
				{
					if (stack.Count == 0) break;
					if (stack.Count == 1) EndPara();
					(cur, uc, skip) = stack.Pop();
					i++; groupStart = false; continue;
				}
				if (c == '\r' || c == '\n') { i++; continue; }
				if (c != '\\') { Emit(c.ToString()); groupStart = false; i++; continue; }
				// control symbol or word
				i++;
				if (i >= rtf.Length) break;
				char d = rtf[i];
				bool first = groupStart; groupStart = false;
				if (d == '\\' || d == '{' || d == '}') { Emit(d.ToString()); i++; continue; }
				if (d == '\n' || d == '\r') { Emit("\n"); i++; continue; }
				if (d == '~') { Emit("\u00A0"); i++; continue; }
				if (d == '-') { i++; continue; }
				if (d == '_') { Emit("\u2011"); i++; continue; }
				if (d == '*') { skip = true; i++; continue; }
				if (d == '\'')
				{
					if (i + 2 < rtf.Length && byte.TryParse(rtf.Substring(i + 1, 2), NumberStyles.HexNumber, null, out byte hb)) Emit(Cp1252.GetString(new[] { hb }));
					i += 3; continue;
				}
				if (!char.IsLetter(d)) { i++; continue; }
				int ws = i;
				while (i < rtf.Length && char.IsLetter(rtf[i])) i++;
				string word = rtf.Substring(ws, i - ws);
				int ns = i;
				if (i < rtf.Length && (rtf[i] == '-' || char.IsDigit(rtf[i]))) { i++; while (i < rtf.Length && char.IsDigit(rtf[i])) i++; }
				bool hasArg = i > ns;
				int arg = hasArg ? int.Parse(rtf.Substring(ns, i - ns), CultureInfo.InvariantCulture) : 1;
				if (i < rtf.Length && rtf[i] == ' ') i++;
				if (first && SkipDestinations.Contains(word)) { skip = true; continue; }
				switch (word)
				{
					case "par": case "line": case "sect": Emit("\n"); break;
					case "page": Emit("\f"); break;
					case "tab": Emit("\t"); break;
					case "emdash": Emit("\u2014"); break;
					case "endash": Emit("\u2013"); break;
					case "lquote": Emit("\u2018"); break;
					case "rquote": Emit("\u2019"); break;
					case "ldblquote": Emit("\u201C"); break;
					case "rdblquote": Emit("\u201D"); break;
					case "bullet": Emit("\u2022"); break;
					case "uc": uc = arg; break;
					case "u": Emit(((char)(arg < 0 ? arg + 65536 : arg)).ToString()); toSkip = skip ? 0 : uc; break;
					case "b": cur = Set(cur, NSAttributedString.B, arg != 0); break;
					case "i": cur = Set(cur, NSAttributedString.I, arg != 0); break;
					case "ul": cur = Set(cur, NSAttributedString.U, arg != 0); break;
					case "ulnone": cur = Set(cur, NSAttributedString.U, false); break;
					case "strike": cur = Set(cur, NSAttributedString.S, arg != 0); break;
					case "plain": cur &= 48; break;
					case "pard": cur &= 15; break;
					case "ql": cur &= 15; break;
					case "qc": cur = cur & 15 | 16; break;
					case "qr": cur = cur & 15 | 32; break;
					case "qj": cur = cur & 15 | 48; break;
				}
			}
			EndPara();
			return new NSAttributedString { Text = text.ToString(), Fmt = fmt };
		}

		static int Set(int f, int bit, bool on) { return on ? f | bit : f & ~bit; }

		public static string Write(NSAttributedString s, int start, int length)
		{
			var sb = new StringBuilder();
			// The header always names Times-Roman at 12 points and a white-only colour table,
			// whatever the string held, while Cocoa writes the fonts and colours actually used.
			sb.Append("{\\rtf1\\ansi\\ansicpg1252\\cocoartf2639\n\\cocoatextscaling0\\cocoaplatform0{\\fonttbl\\f0\\froman\\fcharset0 Times-Roman;}\n");
			sb.Append("{\\colortbl;\\red255\\green255\\blue255;}\n{\\*\\expandedcolortbl;;}\n");
			sb.Append("\\pard\\pardirnatural\\partightenfactor0\n\n\\f0\\fs24 \\cf0 ");
			int end = Math.Min(s.Text.Length, start + length), prev = 0, align = 0;
			bool paraStart = true;
			for (int k = Math.Max(0, start); k < end; k++)
			{
				char c = s.Text[k];
				int f = s.Fmt[k];
				if (paraStart && (f & 48) != align)
				{
					align = f & 48;
					sb.Append("\\pard\\pardirnatural" + (align == 16 ? "\\qc" : align == 32 ? "\\qr" : align == 48 ? "\\qj" : "") + "\\partightenfactor0\n");
				}
				paraStart = false;
				int diff = (f ^ prev) & 15;
				if (diff != 0)
				{
					if ((diff & NSAttributedString.B) != 0) sb.Append((f & NSAttributedString.B) != 0 ? "\\b" : "\\b0");
					if ((diff & NSAttributedString.I) != 0) sb.Append((f & NSAttributedString.I) != 0 ? "\\i" : "\\i0");
					if ((diff & NSAttributedString.U) != 0) sb.Append((f & NSAttributedString.U) != 0 ? "\\ul \\ulc0" : "\\ulnone");
					if ((diff & NSAttributedString.S) != 0) sb.Append((f & NSAttributedString.S) != 0 ? "\\strike \\strikec0" : "\\strike0\\striked0");
					sb.Append(' ');
					prev = f & 15;
				}
				switch (c)
				{
					case '\\': sb.Append("\\\\"); break;
					case '{': sb.Append("\\{"); break;
					case '}': sb.Append("\\}"); break;
					case '\t': sb.Append("\\tab "); break;
					case '\r': break;
					case '\n': sb.Append("\\\n"); paraStart = true; break;
					case '\f': sb.Append("\\page "); paraStart = true; break;
					default:
						if (c >= 0x20 && c < 0x7F) sb.Append(c);
						else if (Cp1252High.TryGetValue(c, out byte b)) sb.Append("\\'" + b.ToString("x2"));
						else sb.Append("\\uc0\\u" + (int)c + " ");
						break;
				}
			}
			sb.Append('}');
			return sb.ToString();
		}
	}
}
