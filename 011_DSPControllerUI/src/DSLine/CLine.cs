/*
 * Splits a control line of the form object*keyword=value: the text after the first '=' is the
 * value, and the last '*' before it divides object from keyword, so "a*b*c=5" gives "a*b", "c" and
 * "5"; absent parts stay null.
 */
using System;

namespace DSLine
	{
	public class CLine
		{
		private string objectOfCtrl;
		private string keywordOfCtrl;
		private string parameterOfCtrl;

		public CLine(string line)
			{
			int res = line.IndexOf('=');
			if(res != line.Length && res != -1)
				{
				parameterOfCtrl = line.Substring(res + 1);
				line = line.Substring(0, res);
				}
			res = line.LastIndexOf('*');
			if(res != line.Length && res != -1)
				{
				objectOfCtrl = line.Substring(0, res);
				keywordOfCtrl = line.Substring(res + 1);
				}
			else
				{
				keywordOfCtrl = line;
				}
			}

		public string GetObject()
			{
			return objectOfCtrl;
			}

		public string GetKeyword()
			{
			return keywordOfCtrl;
			}

		public string GetValue()
			{
			return parameterOfCtrl;
			}
		}
	}
