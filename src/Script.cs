using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Linq;

namespace RMSEdit
{
    class Script
    {
        /// <summary>
        /// Filled only by AddCompileError and recreated at the start of each CompileScript call, so
        /// it is null until the first compile.
        /// </summary>
        private List<String> CompileErrs; //List of compile errors

        /// <summary>
        /// Counts the records written during the current compile. It is reset at the start and
        /// raised once for each command line that parses fully.
        /// </summary>
        private int CommandCount = 0;
        
        /// <summary>
        /// Text form of the script. After a compile it holds the lowercased, constant-substituted
        /// text, not the text that was set.
        /// </summary>
        private string DecompiledForm; //A string containing the script in its decompiled form
        /// <summary>
        /// Binary form of the script: 100 records of 61 bytes each, one command byte followed by 15
        /// low and 15 high 16-bit values, 6100 bytes in all.
        /// </summary>
        private byte[] CompiledForm; //A byte array containing the script in its compiled form

        /// <summary>
        /// Each native routine receives the whole record buffer, and the calling code goes on using
        /// that same array after the call.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("PopulousRMG.dll")]
        private static extern void EncodeRMS(byte[] rms);
        //Performs the encoding algorithm to a byte array in a RMS file

        [System.Runtime.InteropServices.DllImport("PopulousRMG.dll")]
        private static extern void DecodeRMS(byte[] rms);
        //Performs the decoding algorithm to a byte array in a RMS file

        [System.Runtime.InteropServices.DllImport("PopulousRMG.dll")]
        private static extern bool IsRMSEncoded(byte[] rms);
        //Detects if a RMS file is encoded or not

        private int[] CommandArguments =
        {
            0,
            8,
            7,
            1,
            6,
            6,
            12,
            8,
            2,
            1,
            1,
            1
        };

        private string[] ScriptCommands =
        {
            "Unknown",
            "Island",
            "RSGen",
            "Smooth",
            "Wildies",
            "Trees",
            "Head",
            "Object",
            "Landscape",
            "Spells",
            "Huts",
            "God"
        };

        /// <summary>
        /// Each value equals the command byte stored in a record and the index into ScriptCommands
        /// and CommandArguments. God is the highest byte treated as valid.
        /// </summary>
        private enum Commands
        {
            Null = 0,
            Island = 1,
            RSGen = 2,
            Smooth = 3,
            Wildies = 4,
            Trees = 5,
            Head = 6,
            Object = 7,
            Landscape = 8,
            Spells = 9,
            Huts = 10,
            God = 11,
        }

        public bool OpenScript(string filename)
        {
            if (Path.GetExtension(filename) == ".rms")
            {
                CompiledForm = File.ReadAllBytes(filename);

                //Checks file size
                if(CompiledForm.Length != 6100)
                {
                    // Both forms are cleared, so a rejected file leaves no script from an earlier
                    // open behind.
                    CompiledForm = null;
                    DecompiledForm = null;
                    return false;
                }

                // Only encoded content is decoded, so a 6100-byte file of plain records opens as
                // well.
                if(IsRMSEncoded(CompiledForm))
                {
                    DecodeRMS(CompiledForm);
                }

                DecompileScript();

                return true;
            }
            else
            {
                // The binary form is dropped because it would not match the loaded text, so saving
                // as .rms fails until CompileScript runs.
                CompiledForm = null;
                DecompiledForm = File.ReadAllText(filename);

                return true;
            }
        }

        /// <summary>
        /// Writes the compiled bytes for a .rms name and the text for any other name. Every
        /// exception becomes a false result, including a .rms save before any open or compile has
        /// produced bytes, since writing a null byte array throws.
        /// </summary>
        public bool SaveScript(string filename)
        {
            try
            {
                if(Path.GetExtension(filename) == ".rms")
                {
                    File.WriteAllBytes(filename, CompiledForm);
                }
                else
                {
                    File.WriteAllText(filename, DecompiledForm);
                }
                return true;
            }
            catch(Exception)
            {
                return false;
            }
        }

        //Compiles the text file into a RMS and encodes it
        public bool CompileScript()
        {
            MemoryStream ms = new MemoryStream(6100);
            BinaryWriter bw = new BinaryWriter(ms);

            // Reset on each compile so the 100-command limit applies only to this text.
            CommandCount = 0;

            // A fresh list makes CompileErrors report only this run's errors.
            CompileErrs = new List<string>();

            DecompiledForm = ReplaceConstants(DecompiledForm.ToLower());

            // Line numbers in error messages are the split index plus one, so they count from 1.
            // A Windows line ending counts as one break.
            string[] lines = DecompiledForm.Replace("\r\n", "\n").Split('\n');

            // Lines are handled in order and each valid line appends one record, so record order
            // follows line order.
            for (int i = 0; i < lines.Length; i++)
            {
                ParseLine(bw, i + 1, lines[i]);

                //Adds error if maximum commands exceeded
                if(CommandCount > 100)
                {
                    // This check runs after every line, so once a 101st command has been written,
                    // every later line, blank ones included, adds this error as well.
                    AddCompileError(String.Format("Line: {0} Over 100 commands", i + 1));
                }
            }

            // Closing the writer flushes any pending bytes into ms before its buffer is taken.
            bw.Close();

            // GetBuffer returns the stream's underlying array rather than a trimmed copy. With at
            // most 100 records this keeps the 6100-byte length that OpenScript checks for.
            CompiledForm = ms.GetBuffer();
            ms.Close();

            if(CompileErrs.Count > 0)
            {
                // On failure CompiledForm still holds the unencoded records; only a compile with
                // no errors encodes them.
                return false;
            }
            else
            {
                // Encoding happens only here, after every record has been written.
                EncodeRMS(CompiledForm);

                return true;
            }
        }

        //Cleans up each line of it's garbage
        private void ParseLine(BinaryWriter bw, int lineNum, string line)
        {
            // Turns one source line into one 61-byte record or one error message. Every failure
            // path adds exactly one error and returns before anything is written, so a bad line
            // never leaves a partial record. A commandId of 0 means no command matched.
            byte commandId = 0;
            // Slots past the command's argument count stay zero in the written record. Low and high
            // values are equal unless RND gives a range.
            UInt16[] lowValues = new UInt16[15];
            UInt16[] highValues = new UInt16[15];

            // Exceptions not caught by an inner handler report a generic syntax error. One example
            // is a line shorter than two characters after trimming, where Substring throws.
            try
            {
                //Removes comments
                int sep = line.IndexOf("//");
                // A // anywhere on the line drops the rest of it, so a comment can follow a
                // command on the same line.
                if (sep >= 0)
                {
                    line = line.Remove(sep, line.Length - sep);
                }

                //Removes Tabs etc
                line = TrimLine(line);
                
                //Check for a blank line
                if (line.Length == 0)
                {
                    // Blank and comment-only lines write nothing and do not count toward the 100
                    // commands.
                    return;
                }

                // Byte counters suffice because the command index stays below 12 and no command
                // takes more than 12 values.
                byte i, j, l;

                //Identifies command by a two character identifier
                string prefix = line.Substring(0, 2);
                // Starts at 1 so that the "Unknown" entry at index 0 can never match. commandId stays
                // 0 when nothing matches.
                for (i = 1; i < 12; i++)
                {
                    // The line is already lowercased, so only the table name needs lowering. For
                    // example, 'island:...' gives the prefix 'is' and commandId 1. Only two
                    // characters are compared, so 'isle:' matches Island as well.
                    if (prefix == ScriptCommands[i].Substring(0, 2).ToLower())
                    {
                        commandId = i;
                        break;
                    }
                }

                //Checks if command found
                if (commandId == 0)
                {
                    //Unknown command
                    AddCompileError(String.Format("Line: {0} Unknown command", lineNum));
                    return;
                }

                //Checks number of arguments
                j = 1;
                // The value count is the number of separators plus one, and a period counts as a
                // separator too, so '1.5' reads as two values. For example, an Island line needs 7
                // separators for its 8 values.
                foreach (char c in line)
                {
                    if (c == ',' || c == '.')
                    {
                        j++;
                    }
                }

                // The count must match exactly; there are no optional trailing values.
                if (j != CommandArguments[commandId])
                {
                    AddCompileError(String.Format("Line: {0} Wrong number of arguments", lineNum));
                    return;
                }

                //Removes command
                sep = line.IndexOf(':');
                // Everything up to and including the first colon is dropped. Without a colon
                // nothing is removed, the command word stays in the first value, and that value
                // then fails to convert.
                line = line.Remove(0, sep + 1);

                // Splitting on the same two characters used for counting keeps the array length
                // equal to the count just checked.
                string[] arguments = line.Split(',', '.');
                
                uint temp;

                //for each argument
                for (j = 0; j < CommandArguments[commandId]; j++)
                {
                    //works out if being used as an on/off value
                    try
                    {
                        // Each value is trimmed of tabs and spaces. An empty value fails
                        // conversion and is reported as a syntax error in that argument.
                        string s = TrimLine(arguments[j]);
                        switch (s)
                        {
                            case "on":
                                // on and off are accepted for every command, not only God, and
                                // store 1 or 0 in both the low and high slot.
                                lowValues[j] = 1;
                                highValues[j] = 1;
                                break;
                            case "off":
                                lowValues[j] = 0;
                                highValues[j] = 0;
                                break;
                            default:
                                
                                //random range
                                if (s.StartsWith("rnd"))
                                {
                                    try
                                    {
                                        //remove rnd()
                                        s = s.Remove(0, 4);
                                        // Drops the final character whatever it is, expecting it
                                        // to be the closing parenthesis.
                                        s = s.Remove(s.Length - 1, 1);

                                        // Without a dash only one part exists, so reading the
                                        // second part throws and the RND format error is reported.
                                        // Any parts after the second are ignored.
                                        string[] rnd = s.Split('-');

                                        for (l = 0; l < 2; l++)
                                        {
                                            //Works out if it is in hex
                                            if (rnd[l].StartsWith("0x"))
                                            {
                                                // Convert.ToUInt32 with base 16 accepts a leading 0x
                                                // itself, so the string is passed in whole.
                                                temp = Convert.ToUInt32(rnd[l], 16);
                                            }
                                            else
                                            {
                                                temp = Convert.ToUInt32(rnd[l]);
                                            }

                                            //checks for overflows
                                            if (temp > 0xFFFF)
                                            {
                                                //Argument too large
                                                AddCompileError(String.Format("Line: {0} Argument {1} is too large", lineNum, j + 1));
                                                // Each end of a range is limited to 16 bits, 0 to
                                                // 65535.
                                                return;
                                            }

                                            if(l == 0)
                                            {
                                                lowValues[j] = Convert.ToUInt16(temp);
                                            }
                                            else
                                            {
                                                highValues[j] = Convert.ToUInt16(temp);
                                            }   
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        //Syntax error in rnd
                                        AddCompileError(String.Format("Line: {0} Argument {1} Error in RND. Format is RND(1-100)", lineNum, j + 1));
                                        return;
                                    }
                                }
                                else
                                {
                                    //Works out if it is in hex
                                    if (s.StartsWith("0x"))
                                    {
                                        temp = Convert.ToUInt32(s, 16);
                                    }
                                    else
                                    {
                                        // Negative or non-numeric decimal text throws here and is
                                        // reported as a syntax error in this argument.
                                        temp = Convert.ToUInt32(s);
                                    }

                                    //special check for Spells and Huts
                                    if ((Commands)commandId == Commands.Spells || (Commands)commandId == Commands.Huts)
                                    {
                                        // Spells and Huts take a single 32-bit value, split across
                                        // slots 0 and 1 as its two 16-bit halves. On a
                                        // little-endian machine 0x00010002 gives slot 0 = 2 and
                                        // slot 1 = 1. Values wider than 32 bits have already
                                        // failed in the conversion above.
                                        byte[] bytes = BitConverter.GetBytes(temp);
                                        lowValues[0] = BitConverter.ToUInt16(bytes, 0);
                                        lowValues[1] = BitConverter.ToUInt16(bytes, 2);
                                        // The high halves copy the low ones, so this value is
                                        // never read back as a range.
                                        highValues[0] = lowValues[0];
                                        highValues[1] = lowValues[1];
                                    }
                                    else
                                    {
                                        //checks for overflows
                                        if (temp > 0xFFFF)
                                        {
                                            //Argument too large
                                            AddCompileError(String.Format("Line: {0} Argument {1} is too large", lineNum, j + 1));
                                            return;
                                        }
                                        // The check above guarantees the value fits, so this
                                        // conversion cannot overflow.
                                        lowValues[j] = Convert.ToUInt16(temp);
                                        highValues[j] = lowValues[j];
                                    }
                                }
                                break;
                        }
                    }
                    catch (Exception)
                    {
                        //general error in argument
                        AddCompileError(String.Format("Line: {0} Syntax error in argument {1}", lineNum, j + 1));
                        return;
                    }
                }
                
                //Writes command
                bw.Write(commandId);
                for (l = 0; l < 15; l++)
                {
                    bw.Write(lowValues[l]);
                }
                for (l = 0; l < 15; l++)
                {
                    bw.Write(highValues[l]);
                }
                // Counted only after a full record is written, so rejected lines do not use up any
                // of the 100 slots.
                CommandCount++;
            }
            catch (Exception)
            {
                //general error
                AddCompileError(String.Format("Line: {0} Syntax error", lineNum));
            }
        }

        /// <summary>
        /// Removes only tab and space characters from both ends, tabs first and then spaces.
        /// </summary>
        private string TrimLine(string line)
        {
            line = line.Trim('\t');
            line = line.Trim(' ');

            return line;
        }

        /// <summary>
        /// Errors are kept as preformatted 'Line: n ...' strings in the order they were found.
        /// </summary>
        private void AddCompileError(string error)
        {
            CompileErrs.Add(error);
        }

        /// <summary>
        /// Rebuilds the text form from CompiledForm, which must hold at least 6100 bytes because
        /// exactly 100 records are read. The output has one line for each non-blank record.
        /// </summary>
        private void DecompileScript()
        {
            byte commandId;
            UInt16[] lowValues = new UInt16[15];
            UInt16[] highValues = new UInt16[15];

            StringBuilder sb = new StringBuilder();

            MemoryStream ms = new MemoryStream(CompiledForm);
            BinaryReader br = new BinaryReader(ms);

            // These header lines begin with //, so compiling the text again ignores them.
            sb.AppendLine("//----------------------------");
            sb.AppendLine("//Decompiled random map script");
            sb.AppendLine("//----------------------------");

            // The record count is fixed at 100, matching the 6100-byte check in OpenScript.
            for (int i = 0; i < 100; i++)
            {
                commandId = br.ReadByte();

                //Checks for a blank command
                if (commandId != 0)
                {
                    //Checks for an unknown command number
                    if ((Commands)commandId > Commands.God)
                    {
                        // A byte above God prints as 'Unknown:' with no values, and compiling that
                        // line again reports an unknown command. Its 60 value bytes are still read
                        // below, so later records stay aligned.
                        commandId = 0;
                    }

                    sb.Append(ScriptCommands[commandId]);
                    sb.Append(":");

                    for (int j = 0; j < 15; j++)
                    {
                        lowValues[j] = br.ReadUInt16();
                    }
                    for (int k = 0; k < 15; k++)
                    {
                        highValues[k] = br.ReadUInt16();
                    }

                    // Spells and Huts always print their 32-bit value, 0x and eight hex digits.
                    // Otherwise equal low and high values print as a single value. God prints ON
                    // when the value is non-zero and OFF when it is zero. Unequal values print as
                    // RND(low-high).
                    for (int x = 0; x < CommandArguments[commandId]; x++)
                    {
                        //Checks if numbers are different
                        if (lowValues[x] == highValues[x] && (Commands)commandId != Commands.Spells && (Commands)commandId != Commands.Huts)
                        {
                            // Only God prints ON/OFF, so an 'on' compiled into any other command
                            // prints back as 1.
                            if ((Commands)commandId == Commands.God)
                            {
                                //uses on/off value for god powers
                                if (lowValues[x] == 0)
                                {
                                    sb.Append("OFF");
                                }
                                else
                                {
                                    sb.Append("ON");
                                }
                            }
                            else
                            {
                                // For example, low 7 and high 7 print as 7, while low 3 and high 9
                                // fall to the range branch and print as RND(3-9).
                                sb.Append(lowValues[x]); //Not a range
                            }
                        }
                        else if ((Commands)commandId == Commands.Spells || (Commands)commandId == Commands.Huts) //Special case for Spells and Huts
                        {
                            // Spells and Huts have a single value, so this branch runs once per
                            // record. It joins slots 0 and 1 in the reverse order of ParseLine's
                            // split, so 2 and 1 print as 0x00010002 on a little-endian machine.
                            byte[] bytes = new byte[4];
                            Array.Copy(BitConverter.GetBytes(lowValues[0]), 0, bytes, 0, 2);
                            Array.Copy(BitConverter.GetBytes(lowValues[1]), 0, bytes, 2, 2);
                            sb.AppendFormat("0x{0:X8}", BitConverter.ToUInt32(bytes, 0));
                        }
                        else
                        {
                            sb.AppendFormat("RND({0}-{1})", lowValues[x], highValues[x]); //Is a range
                        }
                        // Commas go only between values, with none after the last.
                        if (x < CommandArguments[commandId] - 1)
                        {
                            sb.Append(",");
                        }
                    }
                    // A bare newline is used, and CompileScript accepts both this and Windows line
                    // endings.
                    sb.Append("\n");
                }
                else
                {
                    // A blank slot's 60 bytes of values are skipped with it.
                    br.ReadBytes(60);
                }
            }
            br.Close();
            ms.Close();

            // Replaces any previous text entirely.
            DecompiledForm = sb.ToString();
        }

        public byte[] CompiledScript
        {
            get { return CompiledForm; }
            set { CompiledForm = value; }
        }

        /// <summary>
        /// Setting new text does not clear CompiledScript, so a .rms save still writes the older
        /// bytes until CompileScript runs.
        /// </summary>
        public string DecompiledScript
        {
            get { return DecompiledForm; }
            set { DecompiledForm = value; }
        }

        /// <summary>
        /// Returns a copy of the errors from the latest compile. The list is created by
        /// CompileScript, so it exists only after a compile.
        /// </summary>
        public string[] CompileErrors
        {
            get { return CompileErrs.ToArray(); }
        }

        /// <summary>
        /// A name and value pair used by ReplaceConstants. Names are stored in upper case and
        /// lowered when used.
        /// </summary>
        private struct ScriptConstant
        {
            private string mName;
            private int mValue;

            public ScriptConstant(string name, int value)
            {
                mName = name;
                mValue = value;
            }

            public string Name
            {
                get { return mName; }
            }

            public int Value
            {
                get { return mValue; }
            }
        }

        /// <summary>
        /// Names are substituted as plain substrings, longest first, so a name that appears inside
        /// another doesn't break it. Several groups reuse the same numbers, and meaning comes only
        /// from the argument position.
        /// </summary>
        private ScriptConstant[] Constants = 
        { 
            new ScriptConstant("BLUE", 0), 
            new ScriptConstant("RED", 1), 
            new ScriptConstant("YELLOW", 2), 
            new ScriptConstant("GREEN", 3), 

            new ScriptConstant("BLOB", 0), 
            new ScriptConstant("RAGGED", 1), 
            new ScriptConstant("RECTANGLE", 2), 

            new ScriptConstant("STONE_HEAD", 0), 
            new ScriptConstant("OBELISK", 3), 
            new ScriptConstant("GARGOYLE", 5), 
            new ScriptConstant("VAULT_OF_KNOWLEDGE", 4), 

            new ScriptConstant("CATEGORY_FOLLOWER", 1), 
            new ScriptConstant("CATEGORY_BUILDING", 2), 
            new ScriptConstant("CATEGORY_CREATURE", 3), 
            new ScriptConstant("CATEGORY_VEHICLE", 4), 
            new ScriptConstant("CATEGORY_SCENERY", 5), 
            new ScriptConstant("CATEGORY_GENERAL", 6), 
            new ScriptConstant("CATEGORY_EFFECT", 7), 
            new ScriptConstant("CATEGORY_SPELL", 8), 
            
            new ScriptConstant("FOLLOWER_WILDMEN", 1), 
            new ScriptConstant("FOLLOWER_BRAVE", 2), 
            new ScriptConstant("FOLLOWER_WARRIOR", 3), 
            new ScriptConstant("FOLLOWER_PREACHER", 4), 
            new ScriptConstant("FOLLOWER_SPY", 5), 
            new ScriptConstant("FOLLOWER_FIREWARRIOR", 6), 
            new ScriptConstant("FOLLOWER_SHAMAN", 7), 
            new ScriptConstant("FOLLOWER_ANGEL_OF_DEATH", 8), 
            
            new ScriptConstant("BUILDING_SMALL_HUT", 1), 
            new ScriptConstant("BUILDING_MEDIUM_HUT", 2), 
            new ScriptConstant("BUILDING_LARGE_HUT", 3), 
            new ScriptConstant("BUILDING_GUARD_TOWER", 4), 
            new ScriptConstant("BUILDING_TEMPLE", 5), 
            new ScriptConstant("BUILDING_SPY_HUT", 6), 
            new ScriptConstant("BUILDING_WARRIOR_HUT", 7), 
            new ScriptConstant("BUILDING_FIREWARRIOR_HUT", 8), 
            new ScriptConstant("BUILDING_BOAT_HUT", 13), 
            new ScriptConstant("BUILDING_BALLOON_HUT", 15), 
            new ScriptConstant("BUILDING_GUARD_POST", 17), 
            new ScriptConstant("BUILDING_VAULT_OF_KNOWLEDGE", 18), 
            new ScriptConstant("BUILDING_PRISON", 19),

            new ScriptConstant("CREATURE_EAGLE", 1), 
            
            new ScriptConstant("VEHICLE_BOAT", 1), 
            new ScriptConstant("VEHICLE_BALLOON", 3), 
            
            new ScriptConstant("SCENERY_TREE_1", 1), 
            new ScriptConstant("SCENERY_TREE_2", 2), 
            new ScriptConstant("SCENERY_TREE_3", 3), 
            new ScriptConstant("SCENERY_TREE_4", 4), 
            new ScriptConstant("SCENERY_TREE_5", 5), 
            new ScriptConstant("SCENERY_TREE_6", 6), 
            new ScriptConstant("SCENERY_PLANT_1", 7), 
            new ScriptConstant("SCENERY_PLANT_2", 8), 
            new ScriptConstant("SCENERY_STONE_HEAD", 9), 
            new ScriptConstant("SCENERY_FIRE", 10), 
            new ScriptConstant("SCENERY_WOOD_PILE", 11), 
            new ScriptConstant("SCENERY_PILLAR", 12), 
            new ScriptConstant("SCENERY_ROCK", 13), 
            new ScriptConstant("SCENERY_PORTAL", 14), 
            new ScriptConstant("SCENERY_ISLAND", 15), 
            new ScriptConstant("SCENERY_BRIDGE", 16), 
            new ScriptConstant("SCENERY_DORMANT_TREE", 17), 
            new ScriptConstant("SCENERY_TOP_LEVEL", 18), 
            new ScriptConstant("SCENERY_SUB_LEVEL", 19), 
            
            new ScriptConstant("GENERAL_DISCOVERY", 2), 
            new ScriptConstant("GENERAL_TRIGGER", 6), 
            
            new ScriptConstant("EFFECT_SIMPLE_BLAST", 1), 
            new ScriptConstant("EFFECT_SPRITE_CIRCLES", 2), 
            new ScriptConstant("EFFECT_SMOKE", 3), 
            new ScriptConstant("EFFECT_LIGHTNING_ELEM", 4), 
            new ScriptConstant("EFFECT_BURN_CELL_OBSTACLES", 5), 
            new ScriptConstant("EFFECT_FLATTEN_LAND", 6), 
            new ScriptConstant("EFFECT_MOVE_RS_PILLAR", 7), 
            new ScriptConstant("EFFECT_PREPARE_RS_LAND", 8), 
            new ScriptConstant("EFFECT_SPHERE_EXPLODE", 9), 
            new ScriptConstant("EFFECT_FIREBALL", 10), 
            new ScriptConstant("EFFECT_FIRECLOUD", 11), 
            new ScriptConstant("EFFECT_GHOST_ARMY", 12), 
            new ScriptConstant("EFFECT_INVISIBILITY", 13), 
            new ScriptConstant("EFFECT_EXPLODE_BLDG_PARTIAL", 14), 
            new ScriptConstant("EFFECT_VOLCANO", 15), 
            new ScriptConstant("EFFECT_HYPNOTISM", 16), 
            new ScriptConstant("EFFECT_LIGHTNING_BOLT", 17), 
            new ScriptConstant("EFFECT_SWAMP", 18), 
            new ScriptConstant("EFFECT_ANGEL_OF_DEATH", 19), 
            new ScriptConstant("EFFECT_TORNADO", 20), 
            new ScriptConstant("EFFECT_SWARM", 21), 
            new ScriptConstant("EFFECT_FIRESTORM", 22), 
            new ScriptConstant("EFFECT_EROSION", 23), 
            new ScriptConstant("EFFECT_LANDBRIDGE", 24), 
            new ScriptConstant("EFFECT_WRATH_OF_GOD", 25), 
            new ScriptConstant("EFFECT_EARTHQUAKE", 26), 
            new ScriptConstant("EFFECT_FLY_THINGUMMY", 27), 
            new ScriptConstant("EFFECT_SPHERE_EXPLODE_AND_FIRE", 28), 
            new ScriptConstant("EFFECT_BIG_FIRE", 29), 
            new ScriptConstant("EFFECT_LIGHTNING", 30), 
            new ScriptConstant("EFFECT_FLATTEN", 31), 
            new ScriptConstant("EFFECT_GENERAL", 32), 
            new ScriptConstant("EFFECT_SHAPE_SPARKLE", 33), 
            new ScriptConstant("EFFECT_LAVA_FLOW", 34), 
            new ScriptConstant("EFFECT_VOLCANO_EXPLOSIONS", 35), 
            new ScriptConstant("EFFECT_PURIFY_LAND", 36), 
            new ScriptConstant("EFFECT_UNPURIFY_LAND", 37), 
            new ScriptConstant("EFFECT_EXPLOSION_1", 38), 
            new ScriptConstant("EFFECT_EXPLOSION_2", 39), 
            new ScriptConstant("EFFECT_LAVA_SQUARE", 40), 
            new ScriptConstant("EFFECT_WW_ELEMENT", 41), 
            new ScriptConstant("EFFECT_LIGHTNING_STRAND", 42), 
            new ScriptConstant("EFFECT_WW_DUST", 43), 
            new ScriptConstant("EFFECT_RAISE_LAND", 44), 
            new ScriptConstant("EFFECT_LOWER_LAND", 45), 
            new ScriptConstant("EFFECT_HILL", 46), 
            new ScriptConstant("EFFECT_VALLEY", 47), 
            new ScriptConstant("EFFECT_PLACE_TREE", 48), 
            new ScriptConstant("EFFECT_RISE", 49), 
            new ScriptConstant("EFFECT_DIP", 50), 
            new ScriptConstant("EFFECT_REIN_ROCK_DEBRIS", 51), 
            new ScriptConstant("EFFECT_CLEAR_MAPWHO", 52), 
            new ScriptConstant("EFFECT_PLACE_SHAMAN", 53), 
            new ScriptConstant("EFFECT_PLACE_WILD", 54), 
            new ScriptConstant("EFFECT_BLDG_SMOKE", 55), 
            new ScriptConstant("EFFECT_MUCH_SIMPLER_BLAST", 56), 
            new ScriptConstant("EFFECT_TUMBLING_BRANCH", 57), 
            new ScriptConstant("EFFECT_CONVERSION_FLASH", 58), 
            new ScriptConstant("EFFECT_HYPNOSIS_FLASH", 59), 
            new ScriptConstant("EFFECT_SPARKLE", 60), 
            new ScriptConstant("EFFECT_SMALL_SPARKLE", 61), 
            new ScriptConstant("EFFECT_EXPLOSION_3", 62), 
            new ScriptConstant("EFFECT_ROCK_EXPLOSION", 63), 
            new ScriptConstant("EFFECT_LAVA_GLOOP", 64), 
            new ScriptConstant("EFFECT_SPLASH_6", 65), 
            new ScriptConstant("EFFECT_SMOKE_CLOUD", 66), 
            new ScriptConstant("EFFECT_SMOKE_CLOUD_ScriptConstant", 67), 
            new ScriptConstant("EFFECT_FIREBALL_2", 68), 
            new ScriptConstant("EFFECT_GROUND_SHOCKWAVE", 69), 
            new ScriptConstant("EFFECT_ORBITER", 70), 
            new ScriptConstant("EFFECT_BIG_SPARKLE", 71), 
            new ScriptConstant("EFFECT_METEOR", 72), 
            new ScriptConstant("EFFECT_CONVERT_WILD", 73), 
            new ScriptConstant("EFFECT_BLDG_SMOKE_2_FULL", 74), 
            new ScriptConstant("EFFECT_BLDG_SMOKE_2_PARTIAL", 75), 
            new ScriptConstant("EFFECT_BLDG_DAMAGED_SMOKE", 76), 
            new ScriptConstant("EFFECT_DELETE_RS_PILLARS", 77), 
            new ScriptConstant("EFFECT_SPELL_BLAST", 78), 
            new ScriptConstant("EFFECT_FIRESTORM_SMOKE", 79), 
            new ScriptConstant("EFFECT_PLAYER_DEAD", 80), 
            new ScriptConstant("EFFECT_REVEAL_FOG_AREA", 81), 
            new ScriptConstant("EFFECT_SHIELD", 82), 
            new ScriptConstant("EFFECT_BOAT_HUT_REPAIR", 83), 
            new ScriptConstant("EFFECT_REEDY_GRASS", 84), 
            new ScriptConstant("EFFECT_SWAMP_MIST", 85), 
            new ScriptConstant("EFFECT_ARMAGEDDON", 86), 
            new ScriptConstant("EFFECT_BLOODLUST", 87), 
            new ScriptConstant("EFFECT_TELEPORT", 88), 
            new ScriptConstant("EFFECT_ATLANTIS_SET", 89), 
            new ScriptConstant("EFFECT_ATLANTIS_INVOKE", 90), 
            new ScriptConstant("EFFECT_STATUE_TO_AOD", 91), 
            new ScriptConstant("EFFECT_FILL_ONE_SHOT", 92), 
            new ScriptConstant("EFFECT_FIRE_ROLL_ELEM", 93), 
            
            new ScriptConstant("BLAST", 2), 
            new ScriptConstant("LIGHTNING", 3), 
            new ScriptConstant("TORNADO", 4), 
            new ScriptConstant("SWARM", 5), 
            new ScriptConstant("INVISIBILITY", 6), 
            new ScriptConstant("HYPNOTISE", 7), 
            new ScriptConstant("FIRESTORM", 8), 
            new ScriptConstant("GHOST_ARMY", 9), 
            new ScriptConstant("ERODE", 10), 
            new ScriptConstant("SWAMP", 11), 
            new ScriptConstant("LANDBRIDGE", 12), 
            new ScriptConstant("ANGEL_OF_DEATH", 13), 
            new ScriptConstant("EARTHQUAKE", 14), 
            new ScriptConstant("FLATTEN", 15), 
            new ScriptConstant("VOLCANO", 16), 
            new ScriptConstant("CONVERT", 17), 
            new ScriptConstant("ARMAGEDDON", 18), 
            new ScriptConstant("MAGICAL_SHIELD", 19), 
            new ScriptConstant("BLOODLUST", 20), 
            new ScriptConstant("TELEPORT", 21) 
        };

        /// <summary>
        /// Replaces every occurrence of each lowercased name, longest first, with its decimal value,
        /// including occurrences inside comments and longer words.
        /// </summary>
        private string ReplaceConstants(string script)
        {
            // Longer names go first, so BUILDING_VAULT_OF_KNOWLEDGE becomes 18 before
            // VAULT_OF_KNOWLEDGE could turn its tail into 4. The sort is stable, so names of equal
            // length keep their table order.
            foreach (ScriptConstant c in Constants.OrderByDescending(constant => constant.Name.Length))
            {
                // Each name is lowered to match the already lowercased script, and its value is
                // written as decimal digits, so 'yellow' becomes '2' and later parses as a decimal
                // value.
                script = script.Replace(c.Name.ToLower(), System.Convert.ToString(c.Value));
            }

            return script;
        }
    }
}
