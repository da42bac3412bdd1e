/*
 * Keeps a flat map of string keys to string values and converts it to and from the text of a
 * single-level JSON object. The string constructor runs parse, which walks the text one character
 * at a time with a small state stack and a two-slot key/value array, and adds each pair when it
 * reaches a comma or the closing brace. A parse exception is logged and keeps whatever pairs were
 * added before it. The indexer reads and writes the map, and Dump writes every pair back out as
 * quoted strings, escaping the values through Escape.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Runtime.InteropServices;


namespace MelraRen
{
	// we don't want to introduce assmbly(.net version) problems, let's simulat a simple json.NET which eases the developers
	[ClassInterface(ClassInterfaceType.None)]
	public class CJsonSim
	{
		// key value pair
		private Dictionary<string, string> content = new Dictionary<string, string>();

		public CJsonSim()
		{ 
		}
		public CJsonSim(String dump)
		{
			try
			{
				content.Clear();
				parse(dump);
			}
			catch (Exception e)
			{
				CAlvaNoLog.WriteLogFile(string.Format("json {0} parse  fail, error:{1}", dump, e.Message));
			}
		}

		/// <summary>
		/// Reading a missing key gives an empty string rather than throwing, so callers cannot tell
		/// a missing key from an empty value.
		/// </summary>
		public String this[string key]
		{
			get
			{
				if (content.ContainsKey(key))
					return content[key];
				else
					return "";
			}
			set
			{ 
				if (value != null)
					content[key] = value;
				// null value will be discarded!
			}
		}
		// dump the data to string
		public String Dump()
		{
			try
			{
				StringBuilder s = new StringBuilder();
				// needComma starts false so the first pair has no leading comma; for example,
				// pairs a=1 and b=2 are written as {"a":"1","b":"2"}.
				bool needComma = false;
				s.Append('{');
				foreach (KeyValuePair<string, string> element in content)
				{
					if (needComma)
						s.Append(",");
					s.Append('\"');
					s.Append(element.Key);
					s.Append('\"');
					s.Append(":\"");
					s.Append(Escape(element.Value));
					s.Append('\"');
					needComma = true;
				}
				s.Append('}');
				return s.ToString();
			}
			catch (Exception e)
			{
				// On any exception the caller still gets a valid empty object rather than partial
				// text.
				CAlvaNoLog.WriteLogFile(string.Format("json dump fail, error:{0}", e.Message));
				return "{}";
			}
		}

		private string Escape(String toescape)
		{
			StringBuilder sb = new StringBuilder();
			foreach (char ch in toescape)
			{
				switch (ch)
				{
					case '\"':
						sb.Append("\\\"");
						//  "\\\"" - the literal chars are: BACKSLASH,QUOTE
						break;
					case '\\':
						sb.Append("\\\\");
						break;
					case '\b':
						sb.Append("\\b");
						break;
					case '\f':
						sb.Append("\\f");
						break;
					case '\n':
						sb.Append("\\n");
						break;
					case '\r':
						sb.Append("\\r");
						break;
					case '\t':
						sb.Append("\\t");
						break;
					case '\v':
						sb.Append("\\u000b");
						break;
					default:
						// Use the full \\u#### 
						// escaping for control chars 
						if ((ch >= '\0') && (ch <= 31))
							sb.Append(String.Format("\\u{0:x4}", (int)ch));
						else // ordinary character 
							sb.Append(ch);
						break;
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// ps_obj marks being inside the outer braces and ps_str being inside a quoted string;
		/// parse never pushes ps_key or ps_value.
		/// </summary>
		enum ParseState
		{
			ps_obj,
			ps_key,
			ps_value,
			ps_str,
		}

		private void parse(String toparse)
		{
			// state is used as a stack: its count gives the brace depth, and its last entry tells
			// whether a quote opens or closes a string.
			List<ParseState> state = new List<ParseState>();
			StringBuilder buffer = new StringBuilder();
			// Each completed token goes into keyvalue[index]; index is 0 for the key until a colon
			// sets it to 1 for the value, and it goes back to 0 after each pair is added.
			String[] keyvalue = { "", "" };
			int index = 0;
			for (int i = 0; i < toparse.Length; i++)
			{
				char ch = toparse[i];
				switch (ch)
				{
					case '{':
						// Only the first opening brace starts the object; any later brace, met
						// while the stack is not empty, is copied into the buffer as text.
						if (state.Count == 0)
						{
							if (buffer.Length == 0)
								state.Add(ParseState.ps_obj);
							else
								throw new Exception(String.Format("Json error: {0} at {1}", toparse, i));
						}
						else
							buffer.Append(ch);
						break;
					case '}':
						// The object closes only when the stack holds just ps_obj; inside a string
						// the count is 2, so the brace becomes text.
						if (state.Count == 1)
						{
							if (state[0] == ParseState.ps_obj)
							{
								state.Clear();
								// A raw value (number, true, false, null) is still in the buffer.
								if (buffer.Length > 0)
								{
									keyvalue[index] = buffer.ToString();
									buffer.Length = 0;
								}
								// Add throws on a duplicate key, so a repeated key aborts the
								// parse and the constructor logs it. An empty object adds nothing.
								if (index == 1)
									content.Add(keyvalue[0], keyvalue[1]);// the last one!
								index = 0;
							}
							else
							{
								throw new Exception(String.Format("Json error: {0} at {1}", toparse, i));
							}
						}
						else
							buffer.Append(ch);// internal obj
						break;
					case ':':
						if (state.Count > 0)
						{
							if (state.Last() == ParseState.ps_str)
								buffer.Append(ch);
							else
								index = 1;// value
						}
						break;
					// A quote with an empty buffer opens a string, and the next quote stores the
					// buffered text into the current slot; a quote that follows unquoted text is
					// rejected.
					case '\"':
						if (state.Count > 0)
						{
							if (state.Last() == ParseState.ps_str)
							{
								keyvalue[index] = buffer.ToString(); 
								buffer.Length = 0;
								state.RemoveAt(state.Count - 1);
							}
							else
							{
								if (buffer.Length == 0)
									state.Add(ParseState.ps_str);// string
								else
									throw new Exception(String.Format("Json error: {0} at {1}", toparse, i));
							}
						}
						// else, discard it
						break;
					// Outside a string a comma ends a pair: in {"a":"x","b":"y"} the first comma
					// adds a→x and resets index so the next token is read as a key.
					case ',':
						if (state.Count > 0)
						{
							if (state.Last() == ParseState.ps_str)
								buffer.Append(ch);
							else
							{
								if (buffer.Length > 0)
								{
									keyvalue[index] = buffer.ToString();
									buffer.Length = 0;
								}
								index = 0;
								content.Add(keyvalue[0], keyvalue[1]);
							}
						}
						// discard
						break;
					// Escapes are decoded both inside and outside strings; a backslash at the very
					// end, or one followed by an unlisted character, is dropped and the next
					// character is handled as usual.
					case '\\':
						if (i + 1 < toparse.Length)
						{
							switch (toparse[i + 1])
							{
								case '\"':
									buffer.Append('\"');
									i++;
									break;
								case '\\':
									buffer.Append('\\');
									i++;
									break;
								case 'b':
									buffer.Append('\b');
									i++;
									break;
								case 'f':
									buffer.Append('\f');
									i++;
									break;
								case 'n':
									buffer.Append('\n');
									i++;
									break;
								case 'r':
									buffer.Append('\r');
									i++;
									break;
								case 't':
									buffer.Append('\t');
									i++;
									break;
								case 'u':
									if (i + 5 < toparse.Length)
									{
										try
										{
											buffer.Append((char)int.Parse(toparse.Substring(i + 2, 4), NumberStyles.HexNumber));
										}
										catch (Exception e) 
										{
											throw new Exception(String.Format("Json error: {0} at {1}, error:{2}", toparse, i, e.Message));
										}
										i += 5;
									}
									else
									{
										throw new Exception(String.Format("Json error: {0} at {1}", toparse, i));
									}
									break;
							}
						}
						break;
					default:
						// ordinary character; whitespace outside a string is skipped
						if ((state.Count > 0 && state.Last() == ParseState.ps_str) || !Char.IsWhiteSpace(ch))
							buffer.Append(ch);
						break;
				}
			}
		}
	}
}
