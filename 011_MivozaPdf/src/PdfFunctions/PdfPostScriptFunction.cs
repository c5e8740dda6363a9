/*
 * Evaluates a PDF type 4 (PostScript calculator) function. The stream's decoded bytes are
 * tokenized and compiled into a flat list of Instruction entries, and a small interpreter runs
 * that list against an OperandStack. Calculate clamps each input to Domain, pushes the inputs in
 * order, runs the list from index 0, then pops OutputCount values and clamps each one to Range.
 * Braced procedures are inlined into the same list: a conditional reserves four slots ahead of its
 * body for the operator and its jump addresses, and Execute recurses into a body until it meets
 * the return entry that closes it. The compiled list is cached in instructions and dropped
 * whenever PostScript is assigned, so CleanWindow has to run before Execute.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.PdfFunctions
{
    /// <summary>
    /// Represents PdfPostScriptFunction.
    /// </summary>
    public class PdfPostScriptFunction : PdfFunction
    {
        /// <summary>
        /// Holds the compiled program: literals, operator codes, reserved conditional slots and
        /// jump addresses in one list indexed by position. Null means the stream has not been
        /// compiled yet. ParseProcedure appends to this list, and Execute reads it by index,
        /// following the addresses stored in it.
        /// </summary>
        private List<Instruction> instructions;

        /// <summary>
        /// Initializes new instance of PdfPostScriptFunction.
        /// </summary>
        /// <param name="cosDictionary"><see cref="PdfCosStream"/>.</param>
        internal PdfPostScriptFunction(PdfCosDictionary cosDictionary)
            : base(cosDictionary)
        {
            // Functions read from an existing dictionary are compiled right away, so a later
            // Calculate finds the instruction list ready.
            CleanWindow();
        }

        /// <summary>
        /// Initializes new instance of PdfPostScriptFunction.
        /// </summary>
        public PdfPostScriptFunction()
            : base(new PdfCosStream())
        {
            // A new function starts with an empty stream and is tagged as function type 4 in its
            // dictionary.
            FunctionDictionary[PdfNames.FunctionType] = new PdfCosNumber(4);
        }

        /// <summary>
        /// Initializes new instance of PdfPostScriptFunction.
        /// </summary>
        /// <param name="postScript">Function defined with PostScript code.</param>
        public PdfPostScriptFunction(Byte[] postScript)
            : this()
        {
            // Assigning through the PostScript setter stores the bytes and also clears any
            // compiled instructions.
            PostScript = postScript;
            FunctionDictionary[PdfNames.FunctionType] = new PdfCosNumber(4);
        }

        /// <summary>
        /// Operator table. The parser stores each operator as its position in this array, and
        /// Execute maps that position back to the name. A keyword missing from this array makes
        /// ParseProcedure fail.
        /// </summary>
        private static String[] operators =
        {
            "abs",
            "add",
            "and",
            "atan",
            "bitshift",
            "ceiling",
            "copy",
            "cos",
            "cvi",
            "cvr",
            "div",
            "dup",
            "eq",
            "exch",
            "exp",
            "false",
            "floor",
            "ge",
            "gt",
            "idiv",
            "index",
            "le",
            "ln",
            "log",
            "lt",
            "mod",
            "mul",
            "ne",
            "neg",
            "not",
            "or",
            "pop",
            "roll",
            "round",
            "sin",
            "sqrt",
            "sub",
            "true",
            "truncate",
            "xor",
            "if",
            "ifelse",
            "return",
        };

        /// <summary>
        /// Gets or sets PostScript code stream.
        /// </summary>
        public Byte[] PostScript
        {
            get
            {
                // Returns the stored stream bytes as they are; compilation in CleanWindow reads
                // DecodedStream instead.
                return (FunctionDictionary as PdfCosStream).Stream;
            }

            set
            {
                // A null stream is refused with ArgumentNullException before anything is changed.
                if (value == null)
                {
                    throw new ArgumentNullException("Stream", "Stream cannot be null.");
                }

                (FunctionDictionary as PdfCosStream).Stream = value;
                // Dropping the compiled list makes the next CleanWindow call recompile from the
                // new bytes.
                instructions = null;
            }
        }

        /// <summary>
        /// Compiles the stream into instructions once; while the list is non-null, further calls do
        /// nothing. The boolean returned by ParseProcedure is not used here, so whatever was
        /// appended up to the point parsing stopped becomes the program.
        /// </summary>
        internal void CleanWindow()
        {
            if (instructions == null)
            {
                instructions = new List<Instruction>();
                // Token scratch buffer: NextToken writes each token's bytes here and returns its
                // length, which the parser uses to read a number or keyword.
                var readHolder = new Byte[64];

                // The tokenizer reads DecodedStream, not the Stream bytes that the PostScript
                // property returns.
                var tokenReserve = new PdfTokenizer((FunctionDictionary as PdfCosStream).DecodedStream);

                // The top-level call also handles the function's outer braces. They take the brace
                // path and reserve slots 0 to 3, which stay None because no if or ifelse follows
                // them; Execute, starting at 0, steps over those slots.
                ParseProcedure(tokenReserve, readHolder);
            }
        }

        /// <summary>
        /// Kind of an Instruction entry, which decides how Execute treats its Value.
        /// </summary>
        private enum InstructionType
        {
            /// <summary>
            /// Placeholder produced by the default constructor; Execute has no case for it, so such
            /// entries are stepped over.
            /// </summary>
            None,

            /// <summary>
            /// Value is a literal that is pushed as is.
            /// </summary>
            Number,

            /// <summary>
            /// Value is an index into operators.
            /// </summary>
            Operator,

            /// <summary>
            /// Value is an instruction index used as a jump target; it is read by the if and ifelse
            /// handlers, and Execute has no case for the entry itself.
            /// </summary>
            Address,
        }

        /// <summary>
        /// One compiled entry: a type plus a Double whose meaning depends on that type. Operator
        /// codes and addresses are whole numbers held in the Double and cast back with (Int32) when
        /// read.
        /// </summary>
        private class Instruction
        {
            /// <summary>
            /// Builds a None entry with value 0. The parser uses these as the four reserved slots
            /// ahead of a conditional and fills them in once if or ifelse has been read.
            /// </summary>
            internal Instruction()
            {
            }

            internal Instruction(InstructionType type, Double value)
            {
                this.type = type;
                this.value = value;
            }

            internal InstructionType Type
            {
                get { return type; }
                set { type = value; }
            }

            internal Double Value
            {
                get { return value; }
                set { this.value = value; }
            }

            /// <summary>
            /// Formats the entry as type and value, for example Number:2, or Operator:1 for add.
            /// </summary>
            public virtual String Describe()
            {
                return String.Format("{0}:{1}", type, value);
            }

            private InstructionType type;
            private Double value;
        }

        /// <summary>
        /// Operand stack kept as two parallel lists. values holds every entry as a Double; types
        /// tags each one, 1 for a number and 0 for a boolean stored as 1 or 0. count tracks their
        /// shared length, and each method adds to or removes from both lists together so the tags
        /// stay aligned with the values. Underflow does not throw: pops on an empty stack yield 0
        /// or false, and the other operations do nothing.
        /// </summary>
        private class OperandStack
        {
            internal OperandStack()
            {
                values = new List<Double>();
                types = new List<Byte>();
                count = 0;
            }

            internal void PushNumber(Double value)
            {
                values.Add(value);
                types.Add(1);
                count++;
            }

            /// <summary>
            /// A boolean becomes 1 or 0 with tag 0, which lets arithmetic operators pop it as a
            /// plain number.
            /// </summary>
            internal void PushBoolean(Boolean value)
            {
                values.Add(value ? 1 : 0);
                types.Add(0);
                count++;
            }

            /// <summary>
            /// Pops the top entry whatever its tag. An empty stack gives 0 instead of throwing, so
            /// a function with too few operands keeps running on zeros.
            /// </summary>
            internal Double PopNumber()
            {
                if (count <= 0)
                {
                    return 0d;
                }

                var item = values[count - 1];
                values.RemoveAt(count - 1);
                types.RemoveAt(count - 1);
                count--;
                return item;
            }

            /// <summary>
            /// Pushes a copy of the top entry together with its tag; an empty stack leaves nothing
            /// to copy.
            /// </summary>
            internal void Duplicate()
            {
                if (count <= 0)
                {
                    return;
                }

                values.Add(values[count - 1]);
                types.Add(types[count - 1]);
                count++;
            }

            /// <summary>
            /// Swaps the top two entries along with their tags; with fewer than two entries nothing
            /// happens.
            /// </summary>
            internal void Exchange()
            {
                if (count <= 1)
                {
                    return;
                }

                var tempLower = values[count - 1];

                var tempUpper = values[count - 2];

                values[count - 1] = tempUpper;

                values[count - 2] = tempLower;

                var tempTypeLower = types[count - 1];

                var tempTypeUpper = types[count - 2];

                types[count - 1] = tempTypeUpper;

                types[count - 2] = tempTypeLower;
            }

            /// <summary>
            /// Pops n and pushes a copy of the entry n places below the new top, where 0 means the
            /// top itself. For a b c with 1 index, count is 3 after the pop and values[3 - 1 - 1]
            /// is b, giving a b c b. An n outside 0 to count - 1 is consumed and nothing is pushed.
            /// </summary>
            internal void Index()
            {
                var offset = (Int32)PopNumber();

                if (offset < 0 || offset >= count)
                {
                    return;
                }

                values.Add(values[count - offset - 1]);

                types.Add(types[count - offset - 1]);

                count++;
            }

            /// <summary>
            /// Pops n and appends copies of the top n entries in their order, so a b c with 2 copy
            /// gives a b c b c. An n of zero or less, or more than the entries left, is consumed
            /// without effect.
            /// </summary>
            internal void Copy()
            {
                var offset = (Int32)PopNumber();

                if (offset <= 0 || offset > count)
                {
                    return;
                }

                // Start of the block to copy. Reading index + i while appending leaves the block
                // undisturbed, because new entries go after it.
                var index = values.Count - offset;

                for (var i = 0; i < offset; i++)
                {
                    var temp = values[index + i];

                    var tempType = types[index + i];

                    values.Add(temp);

                    types.Add(tempType);

                    count++;
                }
            }

            /// <summary>
            /// Pops the top entry as a truth value. Anything above 0 is true, so numbers are
            /// accepted and 0 or a negative number reads as false; an empty stack gives false.
            /// </summary>
            internal Boolean PopBoolean()
            {
                if (count <= 0)
                {
                    return false;
                }

                var item = values[count - 1];
                values.RemoveAt(count - 1);
                types.RemoveAt(count - 1);
                count--;
                return item > 0d;
            }

            /// <summary>
            /// Only the top tag is checked, and this is how and, or, xor and not choose between
            /// their logical and bitwise forms. The second operand is then popped the same way,
            /// whatever its own tag.
            /// </summary>
            internal Boolean IsBooleanOnTop
            {
                get
                {
                    if (count <= 0)
                    {
                        return false;
                    }

                    return types[count - 1] == 0;
                }
            }

            /// <summary>
            /// Rotates the top n entries by j places toward the top, moving the tags with the
            /// values. n is capped at the stack size, and j is reduced to the range 0 to n - 1.
            /// Each pass moves the top entry down to position count - n and shifts the rest up by
            /// one. So a b c with n 3 and j 1 gives c a b, and j -1 becomes j 2, giving b c a.
            /// </summary>
            internal void Roll(Int32 n, Int32 j)
            {
                if (n <= 0)
                {
                    return;
                }

                // Capping n keeps count - n from going below zero when fewer entries exist than
                // requested.
                if (n > values.Count)
                {
                    n = values.Count;
                }

                if (j >= 0)
                {
                    j = j % n;
                }
                else
                {
                    // A negative j becomes n minus its remainder. Example: n 3, j -4 gives 4 % 3 =
                    // 1, then 3 - 1 = 2 forward passes, the same as one pass backward.
                    j = -j % n;

                    if (j != 0)
                    {
                        j = n - j;
                    }
                }

                for (var i = 0; i < j; i++)
                {
                    var temp = values[count - 1];

                    var tempType = types[count - 1];

                    for (var k = count - 1; k > count - n; k--)
                    {
                        values[k] = values[k - 1];

                        types[k] = types[k - 1];
                    }

                    values[count - n] = temp;

                    types[count - n] = tempType;
                }
            }

            private List<Double> values;
            private List<Byte> types;
            private Int32 count;
        }

        /// <summary>
        /// Evaluates the function for one set of inputs. It reads InputCount values from input, so
        /// the array must hold at least that many, and returns a new array of OutputCount values.
        /// The attribute hides the method from editor completion lists.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override Double[] Calculate(Double[] input)
        {
            var stack = new OperandStack();

            Int32 n = InputCount;

            Int32 m = OutputCount;

            var result = new Double[m];

            var domain = Domain;

            var range = Range;

            // Input variables to the stack.
            for (var i = 0; i < n; i++)
            {
                var value = input[i];

                var lowDomainRange = domain[2 * i];

                var highDomainRange = domain[(2 * i) + 1];

                // Clamps the input to its Domain pair: with domain 0 and 1, an input of 1.5 is
                // pushed as 1 and -0.2 as 0. Inputs are pushed in order, so input[0] ends up
                // deepest and the last input is on top.
                var rounded = value > highDomainRange ? highDomainRange : (value < lowDomainRange ? lowDomainRange : value);

                stack.PushNumber(rounded);
            }

            // Evaluate procedures.
            CleanWindow();
            // Runs the list compiled by the preceding CleanWindow call from index 0, where the
            // outer braces' None placeholders sit. A return entry or the end of the list stops the
            // run and leaves the results on the stack.
            Execute(stack, 0);

            // Pop results from stack.
            for (var i = m - 1; i >= 0; i--)
            {
                // Results come off the top, so the last output is popped first and result is
                // filled from the end. With a stack ending 0.2 0.7 and two outputs, result[1] is
                // 0.7 and result[0] is 0.2. Missing results pop as 0 before clamping, and anything
                // left deeper on the stack is ignored.
                var value = stack.PopNumber();

                var lowRange = range[2 * i];

                var highRange = range[(2 * i) + 1];

                // Each output is clamped to its Range pair; for example, 1.3 with range 0 and 1
                // becomes 1.
                result[i] = value > highRange ? highRange : (value < lowRange ? lowRange : value);
            }

            return result;
        }

        /// <summary>
        /// Compiles one procedure level into instructions, appending as it reads and recursing for
        /// each nested braced procedure. It returns true when it meets a closing token, which also
        /// appends a return entry so Execute knows where a body stops. It returns false on end of
        /// input or on any token it does not accept. All levels share the same buffer, so each
        /// token must be used before the next NextToken call.
        /// </summary>
        private Boolean ParseProcedure(PdfTokenizer reader, Byte[] buffer)
        {
            var ok = true;

            var length = 0;

            var type = PdfTokenType.activeValues;
            
            var listNode = default(PdfPostScriptFunction.Instruction);

            // Index of the first of the four slots reserved for a conditional. Slot 0 gets the if
            // or ifelse operator, slot 1 the false-branch address, slot 2 the true-branch address,
            // and slot 3 the address just past both bodies.
            var jumpTag = -1;

            // Index where the first braced body begins, right after the reserved slots.
            var bodyWalker = -1;

            // Index where a second braced body begins, or -1 when only one body was read; this
            // value tells if apart from ifelse.
            var ghostLine = -1;

            while (ok)
            {
                // Read Token.
                length = reader.NextToken(buffer, out type);

                // End of input stops this level with false; at the top level, this is how parsing
                // ends after the outer braces.
                if (length < 0)
                {
                    ok = false;
                    break;
                }

                switch (type)
                {
                    // This token kind is not accepted inside a procedure and ends parsing with
                    // false.
                    case PdfTokenType.valuesList:
                        {
                            ok = false;
                            break;
                        }

                    // Both token kinds are parsed as numbers from the buffer and appended as
                    // literals.
                    case PdfTokenType.logID:
                    case PdfTokenType.childWindow:
                        {
                            // Number
                            var value = PdfStringHelper.ParseNumber(buffer, 0, length);

                            listNode = new Instruction(InstructionType.Number, value);

                            instructions.Add(listNode);

                            break;
                        }

                    // Starts a nested procedure. Four slots are reserved first, because the
                    // keyword that decides what the body means only arrives after the body has
                    // been parsed and appended.
                    case PdfTokenType.pathDisposed:
                        {
                            // True, false sign. Reserve this position.
                            jumpTag = instructions.Count;
                            ghostLine = -1;
                            instructions.Add(new Instruction());
                            instructions.Add(new Instruction());
                            instructions.Add(new Instruction());
                            instructions.Add(new Instruction());
                            bodyWalker = instructions.Count;

                            // The recursive call appends the body and its closing return entry;
                            // its own locals keep this level's jumpTag and bodyWalker intact.
                            ok = ParseProcedure(reader, buffer);
                            
                            if (ok)
                            {
                                length = reader.NextToken(buffer, out type);

                                if (length < 0)
                                {
                                    ok = false;
                                }
                                else
                                {
                                    // True, false sign or operator if or else.
                                    if (type == PdfTokenType.pathDisposed)
                                    {
                                        // A second body directly after the first makes this an
                                        // ifelse candidate, and its start is recorded for the
                                        // false branch.
                                        ghostLine = instructions.Count;

                                        ok = ParseProcedure(reader, buffer);

                                        if (ok == false)
                                        {
                                            break;
                                        }

                                        length = reader.NextToken(buffer, out type);

                                        if (length < 0)
                                        {
                                            ok = false;
                                            break;
                                        }
                                    }

                                    // After one or two bodies, the next token must be the keyword
                                    // that uses them; anything else fails the parse.
                                    if (type == PdfTokenType.childTimer)
                                    {
                                        // If or ifelse.
                                        var keyword = PdfDocEncoding.Instance.GetString(buffer, 0, length);

                                        if (keyword == "if")
                                        {
                                            // if takes exactly one body, so a recorded second body
                                            // fails the parse; slot 1 stays None for if.
                                            if (ghostLine >= 0)
                                            {
                                                ok = false;
                                                break;
                                            }

                                            // Example for { 2 gt { 1 } if }: the outer braces
                                            // reserve 0 to 3, and 2 and gt take 4 and 5. The inner
                                            // braces reserve 6 to 9, and 1 and its return take 10
                                            // and 11. So slot 6 becomes if, slot 8 points to 10,
                                            // and slot 9 points to 12, where the outer body's
                                            // return lands next.
                                            instructions[jumpTag].Type = InstructionType.Operator;
                                            instructions[jumpTag].Value = Array.IndexOf(operators, "if");
                                            instructions[jumpTag + 2].Type = InstructionType.Address;
                                            instructions[jumpTag + 2].Value = bodyWalker;
                                            instructions[jumpTag + 3].Type = InstructionType.Address;
                                            instructions[jumpTag + 3].Value = instructions.Count;
                                        }
                                        else if (keyword == "ifelse")
                                        {
                                            // ifelse needs both bodies, so a missing second body
                                            // fails the parse.
                                            if (ghostLine < 0)
                                            {
                                                ok = false;
                                                break;
                                            }

                                            // In bool { a } { b } ifelse the first body runs on
                                            // true, so slot 2 points to it and slot 1 to the
                                            // second body; slot 3 points past the second body's
                                            // return.
                                            instructions[jumpTag].Type = InstructionType.Operator;
                                            instructions[jumpTag].Value = Array.IndexOf(operators, "ifelse");
                                            instructions[jumpTag + 1].Type = InstructionType.Address;
                                            instructions[jumpTag + 1].Value = ghostLine;
                                            instructions[jumpTag + 2].Type = InstructionType.Address;
                                            instructions[jumpTag + 2].Value = bodyWalker;
                                            instructions[jumpTag + 3].Type = InstructionType.Address;
                                            instructions[jumpTag + 3].Value = instructions.Count;
                                        }
                                        else
                                        {
                                            // Any other keyword after braced bodies fails the
                                            // parse.
                                            ok = false;
                                        }
                                    }
                                    else
                                    {
                                        ok = false;
                                    }
                                }
                            }

                            break;
                        }

                    // The closing token ends this level. The return entry marks where Execute's
                    // recursive call for this body stops, and true tells the caller that the body
                    // is complete.
                    case PdfTokenType.messageCollection:
                        {
                            // End of procedure.
                            listNode = new Instruction();

                            listNode.Type = InstructionType.Operator;

                            listNode.Value = Array.IndexOf(operators, "return");

                            instructions.Add(listNode);

                            return true;
                        }

                    // A plain keyword compiles to its index in operators. An unknown name stops
                    // parsing with false and leaves the entries appended so far.
                    case PdfTokenType.childTimer:
                        {
                            // Operator.
                            var keyword = PdfDocEncoding.Instance.GetString(buffer, 0, length);

                            var opCode = Array.IndexOf(operators, keyword);

                            if (opCode < 0)
                            {
                                ok = false;
                            }
                            else
                            {
                                listNode = new Instruction(InstructionType.Operator, (Double)opCode);

                                instructions.Add(listNode);
                            }

                            break;
                        }

                    default:
                        {
                            ok = false;
                            break;
                        }
                }
            }

            // The loop only ends once ok is false, so this level returns false here; success is
            // reported by the closing-token case.
            return ok;
        }

        /// <summary>
        /// Interprets instructions from start onward against the shared stack. A return entry ends
        /// this call, which is how a conditional's body, run by a recursive call, hands control
        /// back to the if or ifelse entry that called it. Entries of type None or Address have no
        /// case and are stepped over. The int, num and bool locals are scratch operands reused by
        /// every operator case.
        /// </summary>
        private void Execute(OperandStack stack, Int32 start)
        {
            var int1 = 0;

            var int2 = 0;

            var num1 = 0d;

            var num2 = 0d;

            var bool1 = true;

            var bool2 = true;

            for (var i = start; i < instructions.Count; i++)
            {
                switch (instructions[i].Type)
                {
                    case PdfPostScriptFunction.InstructionType.Number:
                        {
                            // Number. Put on stack.
                            stack.PushNumber(instructions[i].Value);
                            break;
                        }

                    case PdfPostScriptFunction.InstructionType.Operator:
                        {
                            // Operator. Execute!
                            var opName = operators[(Int32)instructions[i].Value];

                            // The operator code has been mapped back to its name through
                            // operators, and dispatch is on that string.
                            switch (opName)
                            {
                                case "abs":
                                    {
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Abs(num1));

                                        break;
                                    }

                                // Binary operators pop the right operand first, so for 7 2 sub
                                // num1 is 7 and num2 is 2, giving 5.
                                case "add":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushNumber(num1 + num2);

                                        break;
                                    }

                                // With a boolean on top, both operands are popped as truth values.
                                // Otherwise both are cast to Int32 and combined bitwise, so 12 10
                                // and gives 8.
                                case "and":
                                    {
                                        if (stack.IsBooleanOnTop)
                                        {
                                            bool1 = stack.PopBoolean();

                                            bool2 = stack.PopBoolean();

                                            stack.PushBoolean(bool1 && bool2);
                                        }
                                        else
                                        {
                                            int1 = (Int32)stack.PopNumber();

                                            int2 = (Int32)stack.PopNumber();

                                            stack.PushNumber(int1 & int2);
                                        }

                                        break;
                                    }

                                // Pops the denominator, then the numerator, and returns the angle
                                // in degrees from 0 up to 360. So 0 -1 atan gives 180, and -1 0
                                // atan gives -90 shifted to 270.
                                case "atan":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        num1 = Math.Atan2(num1, num2) * 180 / Math.PI;

                                        if (num1 < 0)
                                        {
                                            num1 += 360;
                                        }

                                        stack.PushNumber(num1);

                                        break;
                                    }

                                // A positive count shifts left, and a negative one shifts right on
                                // the bits read as unsigned, so -8 -1 bitshift gives 2147483644.
                                // C# uses only the low five bits of a shift count, so 1 33
                                // bitshift gives 2.
                                case "bitshift":
                                    {
                                        int2 = (Int32)stack.PopNumber();

                                        int1 = (Int32)stack.PopNumber();

                                        if (int2 > 0)
                                        {
                                            stack.PushNumber(int1 << int2);
                                        }
                                        else if (int2 < 0)
                                        {
                                            stack.PushNumber((UInt32)int1 >> -int2);
                                        }
                                        else
                                        {
                                            stack.PushNumber(int1);
                                        }

                                        break;
                                    }

                                case "ceiling":
                                    {
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Ceiling(num1));

                                        break;
                                    }

                                case "copy":
                                    {
                                        stack.Copy();

                                        break;
                                    }

                                case "cos":
                                    {
                                        // Angles are in degrees: 60 cos gives 0.5, up to
                                        // floating-point error.
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Cos(num1 * Math.PI / 180));

                                        break;
                                    }

                                case "cvi":
                                    {
                                        // The Int32 cast truncates toward zero, so -2.7 cvi gives
                                        // -2.
                                        stack.PushNumber((Int32)stack.PopNumber());

                                        break;
                                    }

                                case "cvr":
                                    {
                                        // The value is unchanged, but it is pushed back with a
                                        // number tag, so a boolean on top becomes 1 or 0.
                                        stack.PushNumber(stack.PopNumber());

                                        break;
                                    }

                                case "div":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        // Real division: a zero divisor gives an infinity or NaN
                                        // rather than an exception.
                                        stack.PushNumber(num1 / num2);

                                        break;
                                    }

                                case "dup":
                                    {
                                        stack.Duplicate();

                                        break;
                                    }

                                case "eq":
                                    {
                                        // Booleans are compared by their stored 1 or 0, so true
                                        // and 1 compare equal.
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushBoolean(num1 == num2);

                                        break;
                                    }

                                case "exch":
                                    {
                                        stack.Exchange();

                                        break;
                                    }

                                case "exp":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        // Raises num1 to the power num2 via Math.Pow, so 2 3 exp
                                        // gives 8.
                                        stack.PushNumber(Math.Pow(num1, num2));

                                        break;
                                    }

                                case "false":
                                    {
                                        stack.PushBoolean(false);

                                        break;
                                    }

                                case "floor":
                                    {
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Floor(num1));

                                        break;
                                    }

                                case "ge":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushBoolean(num1 >= num2);

                                        break;
                                    }

                                case "gt":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushBoolean(num1 > num2);

                                        break;
                                    }

                                case "idiv":
                                    {
                                        // Both operands are truncated to Int32 first, so 7.9 2
                                        // idiv gives 3; a zero divisor throws
                                        // DivideByZeroException.
                                        int2 = (Int32)stack.PopNumber();

                                        int1 = (Int32)stack.PopNumber();

                                        stack.PushNumber(int1 / int2);

                                        break;
                                    }

                                case "index":
                                    {
                                        stack.Index();

                                        break;
                                    }

                                case "le":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushBoolean(num1 <= num2);

                                        break;
                                    }

                                case "ln":
                                    {
                                        // Natural logarithm; the log case below uses base 10.
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Log(num1));

                                        break;
                                    }

                                case "log":
                                    {
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Log10(num1));

                                        break;
                                    }

                                case "lt":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushBoolean(num1 < num2);

                                        break;
                                    }

                                case "mod":
                                    {
                                        // The remainder keeps the sign of the dividend, so -7 3
                                        // mod gives -1; a zero divisor throws
                                        // DivideByZeroException.
                                        int2 = (Int32)stack.PopNumber();

                                        int1 = (Int32)stack.PopNumber();

                                        stack.PushNumber(int1 % int2);

                                        break;
                                    }

                                case "mul":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushNumber(num1 * num2);

                                        break;
                                    }

                                case "ne":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushBoolean(!(num1 == num2));

                                        break;
                                    }

                                case "neg":
                                    {
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(-num1);

                                        break;
                                    }

                                case "not":
                                    {
                                        // A boolean on top is negated; otherwise the integer is
                                        // complemented bitwise, so 0 not gives -1.
                                        if (stack.IsBooleanOnTop)
                                        {
                                            bool1 = stack.PopBoolean();

                                            stack.PushBoolean(!bool1);
                                        }
                                        else
                                        {
                                            int1 = (Int32)stack.PopNumber();

                                            stack.PushNumber(~int1);
                                        }

                                        break;
                                    }

                                case "or":
                                    {
                                        if (stack.IsBooleanOnTop)
                                        {
                                            bool1 = stack.PopBoolean();

                                            bool2 = stack.PopBoolean();

                                            stack.PushBoolean(bool1 || bool2);
                                        }
                                        else
                                        {
                                            int1 = (Int32)stack.PopNumber();

                                            int2 = (Int32)stack.PopNumber();

                                            stack.PushNumber(int1 | int2);
                                        }

                                        break;
                                    }

                                case "pop":
                                    {
                                        // Discards the top entry whatever its tag.
                                        stack.PopNumber();

                                        break;
                                    }

                                case "roll":
                                    {
                                        // Pops j, then n, so a b c 3 1 roll rotates the top three
                                        // entries by one, giving c a b.
                                        int2 = (Int32)stack.PopNumber();

                                        int1 = (Int32)stack.PopNumber();

                                        stack.Roll(int1, int2);

                                        break;
                                    }

                                case "round":
                                    {
                                        num1 = stack.PopNumber();

                                        // Math.Round without a mode rounds halves to even: 2.5
                                        // gives 2, and 3.5 gives 4.
                                        stack.PushNumber(Math.Round(num1));

                                        break;
                                    }

                                case "sin":
                                    {
                                        // Angles are in degrees, as for cos.
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Sin(num1 * Math.PI / 180));

                                        break;
                                    }

                                case "sqrt":
                                    {
                                        num1 = stack.PopNumber();

                                        stack.PushNumber(Math.Sqrt(num1));

                                        break;
                                    }

                                case "sub":
                                    {
                                        num2 = stack.PopNumber();

                                        num1 = stack.PopNumber();

                                        stack.PushNumber(num1 - num2);

                                        break;
                                    }

                                case "true":
                                    {
                                        stack.PushBoolean(true);

                                        break;
                                    }

                                case "truncate":
                                    {
                                        num1 = stack.PopNumber();

                                        // The cast to Int32 drops the fraction toward zero, the
                                        // same as cvi.
                                        stack.PushNumber((Int32)num1);

                                        break;
                                    }

                                case "xor":
                                    {
                                        // Uses the same dispatch on the top tag as and, so 6 3 xor
                                        // gives 5.
                                        if (stack.IsBooleanOnTop)
                                        {
                                            bool1 = stack.PopBoolean();

                                            bool2 = stack.PopBoolean();

                                            stack.PushBoolean(bool1 ^ bool2);
                                        }
                                        else
                                        {
                                            int1 = (Int32)stack.PopNumber();

                                            int2 = (Int32)stack.PopNumber();

                                            stack.PushNumber(int1 ^ int2);
                                        }

                                        break;
                                    }

                                case "if":
                                    {
                                        // Pops the condition. When it is true, the body at the
                                        // address in slot i + 2 runs in a recursive call until its
                                        // return entry.
                                        bool1 = stack.PopBoolean();

                                        if (bool1)
                                        {
                                            Execute(stack, (Int32)instructions[i + 2].Value);
                                        }

                                        // Continues at the address in slot i + 3, past the
                                        // reserved slots and the inlined body; the - 1 offsets the
                                        // loop's i++.
                                        i = (Int32)instructions[i + 3].Value - 1;

                                        break;
                                    }

                                case "ifelse":
                                    {
                                        bool1 = stack.PopBoolean();

                                        if (bool1)
                                        {
                                            Execute(stack, (Int32)instructions[i + 2].Value);
                                        }
                                        else
                                        {
                                            // A false condition runs the second body, whose
                                            // address is in slot i + 1.
                                            Execute(stack, (Int32)instructions[i + 1].Value);
                                        }

                                        i = (Int32)instructions[i + 3].Value - 1;

                                        break;
                                    }

                                // Ends this call. For a conditional body, control goes back to the
                                // if or ifelse case; at the outermost level, Calculate then reads
                                // the results.
                                case "return":
                                    {
                                        return;
                                    }

                                default:
                                    {
                                        // Any name without a case here ends this call the same way
                                        // as return.
                                        return;
                                    }
                            }

                            break;
                        }
                }
            }
        }
    }
}
