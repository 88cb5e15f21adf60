/*
 * Splits a control line of the form object*keyword=value into three parts. Text after the first
 * '=' is the value; in what precedes it, the last '*' separates object from keyword, so "a*b*c=5"
 * gives object "a*b", keyword "c" and value "5". Without '=' the value stays null, and without '*'
 * the object stays null and the whole left part is the keyword.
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
            int i = line.IndexOf('=');
            if (i != line.Length && i != -1)
            {
                parameterOfCtrl = line.Substring(i + 1);
                line = line.Substring(0, i);
            }

            i = line.LastIndexOf('*');
            if (i != line.Length && i != -1)
            {
                objectOfCtrl = line.Substring(0, i);
                keywordOfCtrl = line.Substring(i + 1);
            }
            else
                keywordOfCtrl = line;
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
