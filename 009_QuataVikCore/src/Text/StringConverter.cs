/*
 * Converts text between Unicode Armenian and Georgian and single-byte codes, transliterates both
 * scripts to Latin letters, strips control characters and checks tax codes. The string and
 * byte-array methods loop one char at a time over a per-char mapper, so a char maps the same
 * wherever it appears; TranslitArmenian is the exception and looks at neighbouring chars.
 * FromArmenianUnicodeToInt and FromGeorgianUnicodeToInt hold the mappings toward single-byte codes
 * for both the char and byte-array methods. ToArmenianUnicode and ToGeorgianUnicode go the other
 * way.
 */
using System;
using System.Linq;
using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Text;

namespace QuataVik.Core.Text
{
	public abstract class StringConverter
	{
		/// <summary>
		/// A null source returns null; other strings keep their length, one output char per input
		/// char.
		/// </summary>
		public static string ToArmenianUnicode(string source)
		{
			if (source == null) return null;
			System.Text.StringBuilder result = new System.Text.StringBuilder(source.Length);
			for (int i = 0; i < source.Length; i++)
				result.Append(ToArmenianUnicode(source[i]));
			return result.ToString();
		}

		/// <summary>
		/// Codes 178-253 alternate: even codes count up from 1329 (U+0531, Armenian capitals) and
		/// odd codes from 1377 (U+0561, small letters). Example: 180 gives cvt 2, even, so 1329 + 1
		/// = 1330; 181 gives cvt 3, odd, so 1377 + 1 = 1378. Codes outside this range and the
		/// switch come back unchanged.
		/// </summary>
		public static char ToArmenianUnicode(char source)
		{
			int icvt = (int)source;
			if (icvt >= 178 && icvt <= 253)
			{
				int cvt;
				cvt = icvt - 178;
				if ((icvt % 2) == 0)
					icvt = 1329 + (cvt + 0) / 2;
				else
					icvt = 1377 + (cvt - 1) / 2;
				return (char)icvt;
			}

			switch (icvt)
			{
				case 168:
					return 'և';
				case 167:
					return 'ՙ';
				case 166:
					return '՚';
				case 177:
					return '՞';
				case 176:
					return '՜';
				case 170:
					return '՝';
				case 175:
					return '՛';
				default:
					return source;
			}
		}

		/// <summary>
		/// Each char becomes a Latin string from the switch, but Ո and ո (0x548 and 0x578) are
		/// checked first. Before Ւ or ւ they give "U" or "u", and that following Ւ/ւ then adds
		/// nothing. At the string start or after a space they give "Vo" or "vo". Elsewhere they
		/// fall through to "O" or "o". Example: "ուր" gives "u" + "" + "r" = "ur". A null source
		/// throws on source.Length.
		/// </summary>
		public static string TranslitArmenian(string source, bool withoutApostrophes = false)
		{
			System.Text.StringBuilder result = new System.Text.StringBuilder();

			char cs;
			string cd = null;
			bool resolved;

			for (int i = 0; i < source.Length; i++)
			{
				cs = source[i];
				resolved = false;
				if (cs == 0x548)
				{
					if ((i < (source.Length - 1)) && (source[i + 1] == 0x552 || source[i + 1] == 0x582))
					{
						cd = "U";
						resolved = true;
					}
					else if ((i == 0) || (source[i - 1] == ' '))
					{
						cd = "Vo";
						resolved = true;
					}
				}
				if (cs == 0x578)
				{
					if ((i < (source.Length - 1)) && (source[i + 1] == 0x552 || source[i + 1] == 0x582))
					{
						cd = "u";
						resolved = true;
					}
					else if ((i == 0) || (source[i - 1] == ' '))
					{
						cd = "vo";
						resolved = true;
					}
				}
				if (!resolved)
					switch (cs)
					{
						case 'Ա':
							cd = "A"; break;
						case 'Բ':
							cd = "B"; break;
						case 'Գ':
							cd = "G"; break;
						case 'Դ':
							cd = "D"; break;
						case 'Ե':
							cd = "E"; break;
						case 'Զ':
							cd = "Z"; break;
						case 'Է':
							cd = "E'"; break;
						case 'Ը':
							cd = "Y'"; break;
						case 'Թ':
							cd = "T'"; break;
						case 'Ժ':
							cd = "Zh"; break;
						case 'Ի':
							cd = "I"; break;
						case 'Լ':
							cd = "L"; break;
						case 'Խ':
							cd = "X"; break;
						case 'Ծ':
							cd = "C'"; break;
						case 'Կ':
							cd = "K"; break;
						case 'Հ':
							cd = "H"; break;
						case 'Ձ':
							cd = "Dz"; break;
						case 'Ղ':
							cd = "Gh"; break;
						case 'Ճ':
							cd = "Ch"; break;
						case 'Մ':
							cd = "M"; break;
						case 'Յ':
							cd = "Y"; break;
						case 'Ն':
							cd = "N"; break;
						case 'Շ':
							cd = "Sh"; break;
						case 'Ո':
							cd = "O"; break;
						case 'Չ':
							cd = "Ch"; break;
						case 'Պ':
							cd = "P"; break;
						case 'Ջ':
							cd = "J"; break;
						case 'Ռ':
							cd = "R'"; break;
						case 'Ս':
							cd = "S"; break;
						case 'Վ':
							cd = "V"; break;
						case 'Տ':
							cd = "T"; break;
						case 'Ր':
							cd = "R"; break;
						case 'Ց':
							cd = "C"; break;
						case 'Ւ':
							cd = ""; break;
						case 'Փ':
							cd = "P'"; break;
						case 'Ք':
							cd = "Q"; break;
						case 'Օ':
							cd = "O"; break;
						case 'Ֆ':
							cd = "F"; break;
						case 'ա':
							cd = "a"; break;
						case 'բ':
							cd = "b"; break;
						case 'գ':
							cd = "g"; break;
						case 'դ':
							cd = "d"; break;
						case 'ե':
							cd = "e"; break;
						case 'զ':
							cd = "z"; break;
						case 'է':
							cd = "e'"; break;
						case 'ը':
							cd = "y'"; break;
						case 'թ':
							cd = "t'"; break;
						case 'ժ':
							cd = "zh"; break;
						case 'ի':
							cd = "i"; break;
						case 'լ':
							cd = "l"; break;
						case 'խ':
							cd = "x"; break;
						case 'ծ':
							cd = "c'"; break;
						case 'կ':
							cd = "k"; break;
						case 'հ':
							cd = "h"; break;
						case 'ձ':
							cd = "dz"; break;
						case 'ղ':
							cd = "gh"; break;
						case 'ճ':
							cd = "ch"; break;
						case 'մ':
							cd = "m"; break;
						case 'յ':
							cd = "y"; break;
						case 'ն':
							cd = "n"; break;
						case 'շ':
							cd = "sh"; break;
						case 'ո':
							cd = "o"; break;
						case 'չ':
							cd = "ch"; break;
						case 'պ':
							cd = "p"; break;
						case 'ջ':
							cd = "j"; break;
						case 'ռ':
							cd = "r'"; break;
						case 'ս':
							cd = "s"; break;
						case 'վ':
							cd = "v"; break;
						case 'տ':
							cd = "t"; break;
						case 'ր':
							cd = "r"; break;
						case 'ց':
							cd = "c"; break;
						case 'ւ':
							cd = ""; break;
						case 'փ':
							cd = "p'"; break;
						case 'ք':
							cd = "q"; break;
						case 'օ':
							cd = "o"; break;
						case 'ֆ':
							cd = "f"; break;
						case 'և':
							cd = "ev"; break;
						case '։':
							cd = ":"; break;
						case '՞':
							cd = "?"; break;
						case '՝':
							cd = "'"; break;
						case '՛':
							cd = "'"; break;
						case '“':
							cd = "\""; break;
						case '„':
							cd = "\""; break;
						// These listed chars have no mapping of their own; being at or above 128,
						// they become a space like any other unmapped non-ASCII char, while ASCII
						// chars are copied as they are.
						case '\u0557':
						case '\u0558':
						case 'ՙ':
						case '՚':
						case '՜':
						case '՟':
						case 'ՠ':
						case 'ֈ':
						default:
							if (cs >= 128)
								cd = " ";
							else
								cd = cs.ToString();
							break;
					}
				
				// Only two-char results lose their apostrophe, so "E'" becomes "E" while "Zh" is
				// unchanged and the single "'" made for ՝ and ՛ is kept. Both sides of the & are
				// evaluated, and cd is not null here because every path above assigns it.
				if (withoutApostrophes & cd.Length == 2)
					cd = cd.Replace("'", "");

				result.Append(cd);
			}

			return result.ToString();
		}

		/// <summary>
		/// Maps each Georgian letter to one Latin char and uses case to tell letters apart (თ "T"
		/// against ტ "t", ჩ "C" against ც "c"). The Armenian punctuation and curly quotes map as in
		/// TranslitArmenian; other non-ASCII chars become a space and ASCII is copied. A null
		/// source throws.
		/// </summary>
		public static string TranslitGeorgian(string source)
		{
			System.Text.StringBuilder result = new System.Text.StringBuilder();

			char cs;
			string cd = null;

			for (int i = 0; i < source.Length; i++)
			{
				cs = source[i];
				switch (cs)
				{
					case 'ა':
						cd = "a"; break;
					case 'ბ':
						cd = "b"; break;
					case 'გ':
						cd = "g"; break;
					case 'დ':
						cd = "d"; break;
					case 'ე':
						cd = "e"; break;
					case 'ვ':
						cd = "v"; break;
					case 'ზ':
						cd = "z"; break;
					case 'თ':
						cd = "T"; break;
					case 'ი':
						cd = "i"; break;
					case 'კ':
						cd = "k"; break;
					case 'ლ':
						cd = "l"; break;
					case 'მ':
						cd = "m"; break;
					case 'ნ':
						cd = "n"; break;
					case 'ო':
						cd = "o"; break;
					case 'პ':
						cd = "p"; break;
					case 'ჟ':
						cd = "J"; break;
					case 'რ':
						cd = "r"; break;
					case 'ს':
						cd = "s"; break;
					case 'ტ':
						cd = "t"; break;
					case 'უ':
						cd = "u"; break;
					case 'ფ':
						cd = "f"; break;
					case 'ქ':
						cd = "q"; break;
					case 'ღ':
						cd = "R"; break;
					case 'ყ':
						cd = "y"; break;
					case 'შ':
						cd = "S"; break;
					case 'ჩ':
						cd = "C"; break;
					case 'ც':
						cd = "c"; break;
					case 'ძ':
						cd = "Z"; break;
					case 'წ':
						cd = "w"; break;
					case 'ჭ':
						cd = "W"; break;
					case 'ხ':
						cd = "x"; break;
					case 'ჯ':
						cd = "j"; break;
					case 'ჰ':
						cd = "h"; break;
					case '։':
						cd = ":"; break;
					case '՞':
						cd = "?"; break;
					case '՝':
						cd = "'"; break;
					case '՛':
						cd = "'"; break;
					case '“':
						cd = "\""; break;
					case '„':
						cd = "\""; break;
					default:
						if (cs >= 128)
							cd = " ";
						else
							cd = cs.ToString();
						break;
				}
				result.Append(cd);
			}

			return result.ToString();
		}

		/// <summary>
		/// Null gives null; each char goes through FromArmenianUnicodeToInt and is cast back to
		/// char, so the length is kept.
		/// </summary>
		public static string FromArmenianUnicode(string source)
		{
			if (source == null) return null;
			System.Text.StringBuilder result = new System.Text.StringBuilder(source.Length);
			for (int i = 0; i < source.Length; i++)
				result.Append(FromArmenianUnicode(source[i]));
			return result.ToString();
		}

		/// <summary>
		/// The same loop as FromArmenianUnicode, but over the Georgian mapper.
		/// </summary>
		public static string FromGeorgianUnicode(string source)
		{
			if (source == null) return null;
			System.Text.StringBuilder result = new System.Text.StringBuilder(source.Length);
			for (int i = 0; i < source.Length; i++)
				result.Append(FromGeorgianUnicode(source[i]));
			return result.ToString();
		}
		/// <summary>
		/// Gives one byte per input char, taken from FromArmenianUnicodeToInt; null gives null.
		/// </summary>
		public static byte[] ToArmenianANSI(string source)
		{
			if (source == null) return null;
			byte[] result = new byte[source.Length];
			for (int i = 0; i < source.Length; i++)
				result[i] = (byte)FromArmenianUnicodeToInt(source[i]);

			return result;
		}
		public static byte[] ToGeorgianANSI(string source)
		{
			if (source == null) return null;
			byte[] result = new byte[source.Length];
			for (int i = 0; i < source.Length; i++)
				result[i] = (byte)FromGeorgianUnicodeToInt(source[i]);

			return result;
		}

		public static char FromArmenianUnicode(char source)
		{
			return (char)FromArmenianUnicodeToInt(source);
		}

		/// <summary>
		/// Matches the control chars 0x01-0x08, 0x0B-0x0C, 0x0E-0x1F, 0x7F-0x84 and 0x86-0x9F. Tab,
		/// line feed, carriage return and 0x85 are outside the pattern, so they survive
		/// RemoveXMLRestrictedCharacters.
		/// </summary>
		private static Regex RegExpFilter = new Regex("[\x01-\x08]|[\x0B-\x0C]|[\x0E-\x1F]|[\x7F-\x84]|[\x86-\x9F]");

		/// <summary>
		/// Small letters 1377-1414 and capitals 1329-1366 are computed from the low byte u: 1378 %
		/// 256 = 98 and 98 * 2 - 15 = 181, while 1330 % 256 = 50 and 50 * 2 + 80 = 180. These are
		/// the codes that ToArmenianUnicode turns back into 1378 and 1330. Listed punctuation and
		/// quotes go through the switch.
		/// </summary>
		public static int FromArmenianUnicodeToInt(char source)
		{
			int icvt = (int)source;
			int u = icvt % 256;
			if (icvt >= 1377 & icvt <= 1414)
				return u * 2 - 15;
			if (icvt >= 1329 & icvt <= 1366)
				return u * 2 + 80;
			switch (icvt)
			{
				case 1415:
					return 168;
				case 1369:
					return 39;
				case 1370:
					return 39;
				case 1371:
					return 175;
				case 1372:
					return 176;
				case 1373:
					return 170;
				case 1374:
					return 177;
				case 1375:
					return 32;
				case 1417:
					return 58;
				case 1418:
					return 173;
				case 171:
					return 167;
				case 187:
					return 166;
				case 8220:
					return 167;
				case 8221:
					return 166;
				default:
					// Code points 1024-1279 (icvt / 256 == 4) get codes offset from u: for example
					// 1040 has u 16 and returns 192. Any other char returns only its low byte, so
					// chars above 255 lose their high bits; for example 8212 gives 20.
					if (icvt / 256 == 4)
					{
						if (u == 81)
							return 229;
						if (u == 1)
							return 197;
						return u + 176;
					}
					return u;
			}
		}

		/// <summary>
		/// Deletes every match of RegExpFilter; a null source makes Regex.Replace throw
		/// ArgumentNullException.
		/// </summary>
		public static string RemoveXMLRestrictedCharacters(string source)
		{
			return RegExpFilter.Replace(source, "");
		}

		public static char FromGeorgianUnicode(char source)
		{
			return (char)FromGeorgianUnicodeToInt(source);
		}
		/// <summary>
		/// Georgian letters 4304-4342 and 4347 go through an explicit table, since the codes they
		/// take are not contiguous (4310 gives 198, 4311 gives 200). The default branch is the same
		/// as in FromArmenianUnicodeToInt.
		/// </summary>
		public static int FromGeorgianUnicodeToInt(char source)
		{
			int icvt = (int)source;
			int u = icvt % 256;

			switch (icvt)
			{
				case 4304:
					return 192;
				case 4305:
					return 193;
				case 4306:
					return 194;
				case 4307:
					return 195;
				case 4308:
					return 196;
				case 4309:
					return 197;
				case 4310:
					return 198;
				case 4311:
					return 200;
				case 4312:
					return 201;
				case 4313:
					return 202;
				case 4314:
					return 203;
				case 4315:
					return 204;
				case 4316:
					return 205;
				case 4317:
					return 207;
				case 4318:
					return 208;
				case 4319:
					return 209;
				case 4320:
					return 210;
				case 4321:
					return 211;
				case 4322:
					return 212;
				case 4323:
					return 214;
				case 4324:
					return 215;
				case 4325:
					return 216;
				case 4326:
					return 217;
				case 4327:
					return 218;
				case 4328:
					return 219;
				case 4329:
					return 220;
				case 4330:
					return 221;
				case 4331:
					return 222;
				case 4332:
					return 223;
				case 4333:
					return 224;
				case 4334:
					return 225;
				case 4335:
					return 227;
				case 4336:
					return 228;
				case 4337:
					return 199;
				case 4338:
					return 206;
				case 4339:
					return 213;
				case 4340:
					return 226;
				case 4341:
					return 229;
				case 4342:
					return 230;
				case 4347:
					return 238;
				case 1369:
					return 167;
				case 1370:
					return 166;

				case 171:
					return 167;
				case 187:
					return 166;
				case 8220:
					return 167;
				case 8221:
					return 166;
				default:
					if (icvt / 256 == 4)
					{
						if (u == 81)
							return 229;
						if (u == 1)
							return 197;
						return u + 176;
					}
					return u;
			}
		}

		/// <summary>
		/// Reverses the table in FromGeorgianUnicodeToInt: for example 200 becomes 4311, and 167
		/// and 166 become 1369 and 1370. Chars below 128 are copied, and unlisted chars of 128 or
		/// more keep their own value because chr is left unchanged. Unlike the From string methods
		/// there is no null check, so null throws on source.Length.
		/// </summary>
		public static string ToGeorgianUnicode(string source)
		{
			System.Text.StringBuilder result = new System.Text.StringBuilder();
			int chr;
			for (int i = 0; i < source.Length; i++)
			{
				chr = (int)source[i];
				switch (chr)
				{
					case 192:
						chr = 4304;
						break;
					case 193:
						chr = 4305;
						break;
					case 194:
						chr = 4306;
						break;
					case 195:
						chr = 4307;
						break;
					case 196:
						chr = 4308;
						break;
					case 197:
						chr = 4309;
						break;
					case 198:
						chr = 4310;
						break;
					case 200:
						chr = 4311;
						break;
					case 201:
						chr = 4312;
						break;
					case 202:
						chr = 4313;
						break;
					case 203:
						chr = 4314;
						break;
					case 204:
						chr = 4315;
						break;
					case 205:
						chr = 4316;
						break;
					case 207:
						chr = 4317;
						break;
					case 208:
						chr = 4318;
						break;
					case 209:
						chr = 4319;
						break;
					case 210:
						chr = 4320;
						break;
					case 211:
						chr = 4321;
						break;
					case 212:
						chr = 4322;
						break;
					case 214:
						chr = 4323;
						break;
					case 215:
						chr = 4324;
						break;
					case 216:
						chr = 4325;
						break;
					case 217:
						chr = 4326;
						break;
					case 218:
						chr = 4327;
						break;
					case 219:
						chr = 4328;
						break;
					case 220:
						chr = 4329;
						break;
					case 221:
						chr = 4330;
						break;
					case 222:
						chr = 4331;
						break;
					case 223:
						chr = 4332;
						break;
					case 224:
						chr = 4333;
						break;
					case 225:
						chr = 4334;
						break;
					case 227:
						chr = 4335;
						break;
					case 228:
						chr = 4336;
						break;
					case 199:
						chr = 4337;
						break;
					case 206:
						chr = 4338;
						break;
					case 213:
						chr = 4339;
						break;
					case 226:
						chr = 4340;
						break;
					case 229:
						chr = 4341;
						break;
					case 230:
						chr = 4342;
						break;
					case 238:
						chr = 4347;
						break;
					case 167:
						chr = 1369;
						break;
					case 166:
						chr = 1370;
						break;
				}
				result.Append(chr < 128 ? source[i] : (char)chr);
			}
			return result.ToString();
		}
		/// <summary>
		/// Empty or white-space input either throws or returns an empty string. Eight chars are
		/// kept as they are; ten chars, or eleven with '-' at index 2, go through Right(8). Any
		/// other length throws, or with throwException false becomes empty, then fails int.TryParse
		/// and returns empty. The result must parse as an int, and int.TryParse with default styles
		/// also accepts a leading sign or surrounding white space.
		/// </summary>
		public static string FormatTaxCodeForB2B(string taxCode, bool throwException = true)
		{
			if (string.IsNullOrWhiteSpace(taxCode))
			{
				if (throwException) { throw new ASException(string.Format(Resources.FieldIsEmpty, Resources.OptionsTaxCode)); }
				else return string.Empty;
			}

			if (taxCode.Length != 8)
			{
				if (taxCode.Length == 10 || (taxCode.Length == 11 && taxCode.IndexOf('-') == 2))
				{
					taxCode = taxCode.Right(8);
				}
				else
				{
					if (throwException) { throw new ASException(string.Format(Resources.FieldLengthMustBeEqualTo, Resources.OptionsTaxCode, 8) + ": " + taxCode); }
					else taxCode = string.Empty;
				}
			}
			int number;

			if (int.TryParse(taxCode, out number))
			{
				return taxCode;
			}
			else
			{
				if (throwException) { throw new ASException(string.Format(Resources.FieldContainInvalidSymbol, Resources.OptionsTaxCode)); }
				else return string.Empty;
			}
		}
	}
}
