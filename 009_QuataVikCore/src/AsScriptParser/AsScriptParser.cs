/*
 * Parses a brace-structured script text into a tree of CLexem nodes. Parse removes CRLF pairs from
 * Body and then pulls tokens one at a time from GetToken. GetToken skips blanks and '-comments
 * through AdjustPosition and returns single-character punctuation, quoted strings or bare words. A
 * state machine in Parse turns "name = value;" into simple nodes and "name { ... };" into complex
 * nodes kept on a stack, and keeps a SCRIPT block's body as raw text. An optional leading COMMENT
 * { ... }; block becomes the root's Identifier, and any token out of order throws
 * InvalidOperationException with ParserErr.
 */
using System;
using System.Collections.Generic;

namespace AsScriptParser
{
    /// <summary>
    /// One parsed node: a simple node keeps SimpleValue, a complex node keeps its child nodes in
    /// ComplexValue, and a SCRIPT node keeps raw text.
    /// </summary>
    public class CLexem
    {
        public CLexem()
        {
            ComplexValue = new List<CLexem>();
        }
        public string Identifier { get; set; }
        /// <summary>
        /// SCRIPT nodes count as not complex. Setting true gives ECComplex and setting false gives
        /// ECSimple, never ECScript.
        /// </summary>
        public bool IsComplex
        {
            get
            {
                bool Result = false;
                if (Complexity == CParser.E_Complexity.ECSimple | Complexity == CParser.E_Complexity.ECScript)
                {
                    Result = false;
                }
                else
                {
                    Result = true;
                }
                return Result;
            }
            set
            {
                Complexity = value ? CParser.E_Complexity.ECComplex : CParser.E_Complexity.ECSimple;
            }
        }
        public CParser.E_Complexity Complexity { get; set; }
        bool mQuotedVal;
        internal bool QuotedValue
        {
            set { this.mQuotedVal = value; }
        }
        /// <summary>
        /// Offset in the CRLF-stripped Body where this node's first token starts; Parse cuts
        /// Command from Body starting at this offset.
        /// </summary>
        internal int BeginSection { get; set; } = 0;
        /// <summary>
        /// Set by Parse to the node's source text: through the closing ";" for simple and complex
        /// nodes, and through "};" for SCRIPT nodes.
        /// </summary>
        public string Command { get; set; } = null;
        public int LineNumber { get; set; } = 0;
        //Complex properties
        public int Children => ComplexValue.Count;
        //SimpleProperties
        public string SimpleValue { get; set; }
        public List<CLexem> ComplexValue { get; set; }
        //methods
        public CLexem Item(int i)
        {
            CLexem Result = null;
            Result = null;
            i -= 1; //Adjust zero based array to VB collection
            // The index is 1-based: Item(1) is the first child, and null comes back for a node
            // that is not complex or an index past the end.
            if (Complexity == CParser.E_Complexity.ECComplex)
            {
                if (i < ComplexValue.Count) { Result = ComplexValue[i]; }
            }
            return Result;
        }
        internal void AddChild(CLexem xChild)
        {
            ComplexValue.Add(xChild);
        }

    }
    public class CParser
    {
        public enum E_Complexity
        {
            ECSimple = 0,
            ECScript = 1,
            ECComplex = 2
        }
        enum E_States
        {
            ESIdentifier = 0,
            ESIsSimple = 1,
            /// <summary>
            /// ESIsComplex is an alias of ESIsSimple; after an identifier, the next token decides
            /// which kind of node it is.
            /// </summary>
            ESIsComplex = ESIsSimple,
            ESValue = 2,
            ESValueConcat = 3
        }
        public enum E_Language
        {
            ASLArmenian = 1,
            ASLRussian = 2,
            ASLEnglish = 3
        }
        enum E_Token
        {
            ETInit = -1,
            ETRegular = 0,
            ETScript = 1,
            ETComment = 2,
        }
        private string mFileName;
        string mBaseFolder;
        public string Body { get; set; }
        public string FileName
        {
            get { return mFileName; }
            set
            {
                mFileName = value;
                System.IO.StreamReader FileInput = null;

                // Setting FileName reads the whole file into Body, replacing any text set before.
                FileInput = new System.IO.StreamReader(value);
                Body = FileInput.ReadToEnd();
                FileInput.Close();
            }
        }
        public string BaseFolder
        {
            get { return mBaseFolder; }
            set
            {
                // Adds a trailing backslash when it is missing, so "dir" becomes "dir\".
                mBaseFolder = (value.Substring(value.Length - 1) == @"\" ? value : value + @"\");
            }
        }

        /// <summary>
        /// Root node built by Parse. Count, Value and Comment read it, so they need Parse to have
        /// run first.
        /// </summary>
        CLexem mLexem;
        public int Count
        {
            get
            {
                return mLexem.Children;
            }
        }
        public List<CLexem> Value
        {
            get
            {
                return mLexem.ComplexValue;
            }
        }
        public string Comment
        {
            get
            {
                return mLexem.Identifier;
            }
        }
        //values of error types
        static string[] sErrs = new string[4];
        public CParser()
        {
            sErrs[0] = "=";
            sErrs[1] = "{";
            sErrs[2] = ";";
        }
        public void Parse()
        {
            #region"Function body"
            //fake variables initialization
            CLexem xTemp = new CLexem();
            //nodes stack
            Stack<CLexem> cStack = new Stack<CLexem>();
            //start state
            E_States eState = E_States.ESIdentifier;
            //root lexem initalizing
            mLexem = new CLexem();
            // The root is complex, so the top-level statements become its children and appear
            // through Value and Count.
            mLexem.Complexity = E_Complexity.ECComplex;
            //parsing body initializing
            Body = Body.Replace("\r\n", "");
            //update helper variables
            lBeginSec = 0;
            LineNum = 1;
            ColNum = 1;
            //push the root lexem into the stack;
            cStack.Push(mLexem);
            //start state
            eState = E_States.ESIdentifier;
            // ETInit resets the shared position to 0 and then reads the first regular token.
            string value = GetToken(E_Token.ETInit);
            // An optional leading COMMENT block whose raw text becomes the root's Identifier,
            // which Comment returns.
            if ("COMMENT".Equals(value.ToUpper()))
            {
                value = GetToken(E_Token.ETRegular);//будет {
                if (value != "{")
                    throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);
                mLexem.Identifier = GetToken(E_Token.ETComment);
                // ETComment has already moved past "};", so this reads the first token after the
                // comment block.
                value = GetToken(); //будет }
            }
            while (!string.IsNullOrEmpty(value))
            {
                #region"Syntax check"
                switch (value)
                {
                    case "=":
                        switch (eState)
                        {
                            case E_States.ESIdentifier:
                            case E_States.ESIsSimple:
                                if (eState == E_States.ESIdentifier)
                                {
                                    // An "=" with no identifier before it still creates a simple
                                    // node, one without an Identifier.
                                    xTemp = new CLexem();
                                    cStack.Peek().AddChild(xTemp);
                                    xTemp.LineNumber = LineNum;
                                    xTemp.BeginSection = lBeginSec;
                                }
                                xTemp.Complexity = E_Complexity.ECSimple;
                                eState = E_States.ESValue;
                                break;

                            default:
                                throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);
                        }
                        break;
                    case "{":

                        // "{" is only valid right after an identifier, as in "name { ... };".
                        if (eState != E_States.ESIsSimple)
                            throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);

                        //add new node
                        if (xTemp.Identifier == "SCRIPT")
                        {
                            xTemp.Complexity = E_Complexity.ECScript;
                            // A SCRIPT block is not parsed: its raw text up to "};" becomes
                            // SimpleValue and the node is never pushed, so the following "}" only
                            // ends it.
                            xTemp.SimpleValue = GetToken(E_Token.ETScript);
                        }
                        else
                        {
                            xTemp.Complexity = E_Complexity.ECComplex;
                            cStack.Push(xTemp);
                        }
                        eState = E_States.ESIdentifier;

                        break;
                    case "}":
                        // A stack count of 1 means only the root is left, so this "}" has no
                        // matching "{".
                        if (cStack.Count == 1)
                            throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);

                        if (eState != E_States.ESIdentifier)
                            throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);

                        //pop the stack:
                        if (xTemp.Complexity != E_Complexity.ECScript)
                        {
                            // Popping returns the finished complex node, so the ";" that follows
                            // records that node's Command.
                            xTemp = cStack.Pop();
                        }
                        else
                        {
                            // The extra 2 characters include the "};" that starts at lBeginSec.
                            xTemp.Command = Body.Substring(xTemp.BeginSection, lBeginSec - xTemp.BeginSection + 2);
                            xTemp = cStack.Peek();
                        }
                        eState = E_States.ESValueConcat;
                        break;
                    case ";":
                        if (eState != E_States.ESValueConcat)
                            throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);

                        // The extra 1 character includes the ";". Example: for "A{B=1;};", node B
                        // starts at 2 and its ";" is at 5, giving "B=1;"; A starts at 0 and its
                        // closing ";" is at 7, giving the whole text.
                        xTemp.Command = Body.Substring(xTemp.BeginSection, lBeginSec - xTemp.BeginSection + 1);
                        eState = E_States.ESIdentifier;
                        break;
                    case "+":
                        if (eState != E_States.ESValueConcat)
                            throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);

                        // After "+", another value is expected and is appended to SimpleValue.
                        eState = E_States.ESValue;
                        break;

                    default:
                        switch (eState)
                        {
                            case E_States.ESValue:
                                if (bQuotedValue)
                                {
                                    // The token keeps the opening quote but not the closing one.
                                    // Doubled quotes are collapsed and the opening quote dropped,
                                    // so the token "a""b (from "a""b") becomes a"b.
                                    value = value.Replace("\"\"", "\"").Substring(1);
                                    xTemp.QuotedValue = bQuotedValue;
                                }
                                if (value.Contains("\r\n"))
                                {
                                    throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);
                                }
                                // The += joins parts chained with "+", so "X = a + b;" gives
                                // SimpleValue "ab".
                                xTemp.SimpleValue += value;
                                break;

                            case E_States.ESIdentifier:
                                xTemp = new CLexem();
                                cStack.Peek().AddChild(xTemp);
                                xTemp.LineNumber = LineNum;
                                xTemp.Identifier = value.ToUpper();
                                xTemp.BeginSection = lBeginSec;
                                break;

                            default:
                                //internal error
                                throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);
                        }

                        // Moves to the next state: ESIdentifier (0) becomes ESIsSimple (1), and
                        // ESValue (2) becomes ESValueConcat (3).
                        eState = (E_States)Convert.ToInt32(eState) + 1;

                        break;
                }
                #endregion
                ColNum += value.Length;
                value = GetToken();
            }
            // The input must end between statements with every "{" closed.
            if (!(eState == E_States.ESIdentifier & cStack.Count == 1))
                throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);
            #endregion

        }

        #region Internals

        int LineNum, ColNum;

        bool bQuotedValue;

        int lBeginSec;

        /// <summary>
        /// Returns the next token from Body at iPos and advances iPos, recording in lBeginSec where
        /// the token began. An empty string means the end of the input.
        /// </summary>
        private string GetToken(E_Token Command = E_Token.ETRegular)
        {
            string Token = null;
            string tempChr = null;
            int co = 0;
            int ib = 0;
            int ccnt = 0;
            if (Command == E_Token.ETInit)
            {
                //на всякий случай
                iPos = 0;
            }
            else if (Command == E_Token.ETScript)
            {
                // Returns the raw text up to the next "};" and leaves iPos on that "}", so Parse
                // then sees "}" and ";" as normal tokens.
                ib = Body.IndexOf("};", iPos);
                Token = Body.Substring(iPos, ib - iPos);
                ccnt = GetToken(E_Token.ETRegular).Split("\r\n".ToCharArray()).Length;
                LineNum += ccnt - 1;
                iPos = ib;
                return Token;
            }
            else if (Command == E_Token.ETComment)
            {
                // Unlike ETScript, this moves iPos past the "};", so the closing tokens are
                // consumed here.
                ib = Body.IndexOf("};", iPos);
                Token = Body.Substring(iPos, ib - iPos);
                ccnt = Token.Split("\r\n".ToCharArray()).Length;
                LineNum += ccnt - 1;
                iPos = ib + 2;
                return Token;
            }


            // An iPos of -1 after skipping means only blanks or comments remained.
            AdjustPosition(ref iPos);
            if (iPos == -1)
            {
                Token = "";
                lBeginSec = Body.Length;
                return Token;
            }
            else
            {
                lBeginSec = iPos;
            }

            tempChr = Body.Substring(iPos, 1);
            switch (tempChr)
            {
                // Each of these characters is a token of its own.
                case "{":
                case " ":
                case
                    "}":
                case "=":
                case ";":
                case "+":
                    Token = tempChr;
                    iPos += 1;
                    break;

                // Scans to the closing quote; a quote followed directly by another is an escaped
                // pair, and scanning continues past it. Reaching the end of Body without a closing
                // quote throws.
                case "\"":
                    co = iPos;

                    do
                    {
                        co += 1;

                        while (Body.Substring(co, 1) != "\"")
                        {
                            co += 1;
                            if (co == Body.Length)
                                throw new InvalidOperationException(QuataVik.Core.Resources.ParserErr);
                        }
                        co += 1;
                    } while (Body.Substring(co, 1) == "\"");


                    Token = Body.Substring(iPos, co - iPos - 1);
                    bQuotedValue = true;
                    iPos = co;
                    break;

                default:
                    // A bare word runs until a brace, space, plus, equals, semicolon, CR or tab.
                    co = iPos + 1;

                    while (!"{ }+=;\r\t".Contains(Body.Substring(co, 1)))
                    {
                        co += 1;
                    }
                    Token = Body.Substring(iPos, co - iPos);
                    bQuotedValue = false;
                    iPos = co;
                    break;
            }

            return Token;
        }

        /// <summary>
        /// Static, so one read position is shared by every CParser instance; ETInit resets it at
        /// the start of each Parse.
        /// </summary>
        static int iPos;

        /// <summary>
        /// Moves pos past spaces, tabs, CR/LF and '-comments that run to the end of the line, and
        /// sets it to -1 when nothing is left.
        /// </summary>
        private void AdjustPosition(ref int pos)
        {
            int maxPos = Body.Length - 1;

            if (pos > maxPos)
            {
                pos = -1;
                return;
            }


            while (pos <= maxPos && " '\t\r\n".Contains(Body.Substring(pos, 1)))
            {
                //Checking for a comment line
                if (Body.Substring(pos, 1) == "'")
                {
                    if (Body.IndexOf("\r\n", pos) >= 0)
                    {
                        pos = Body.IndexOf("\r\n", pos) + 2;

                        LineNum += 1;
                        ColNum = 1;

                    }
                    else
                    {
                        pos = -1;
                        return;
                    }
                }
                else if (Body.Substring(pos, 1) == "\r")
                {
                    LineNum += 1;
                    ColNum = -1;
                    pos += 1;
                    ColNum += 1;
                }
                else
                {
                    pos += 1;
                    ColNum += 1;
                }
            }

            if (pos > maxPos)
                pos = -1;
        }
        #endregion

        /// <summary>
        /// Looks up the resource "Parser" plus sNum in the Resources culture, so sNum "3" reads the
        /// key "Parser3".
        /// </summary>
        public string LoadResString(string sNum)
        {
            return QuataVik.Core.Resources.ResourceManager.GetString("Parser" + sNum, QuataVik.Core.Resources.Culture);
        }
    }
}
