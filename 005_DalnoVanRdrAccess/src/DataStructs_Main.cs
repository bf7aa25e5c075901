/*
 * Managed wrappers for the fixed-size records exchanged with a reader: IDs kept as five bytes of
 * packed BCD, nine-byte templates, message and name texts, user records, time zone and holiday
 * tables, bell schedules, status and datalog entries. Byte-buffer classes take memory from
 * NativeBuffer.Allocate, some in their constructor and some not at all. Dispose passes a non-null
 * buffer to NativeBuffer.Free, while Release only suppresses finalization and frees nothing.
 * Composite records build their parts in their constructors, so fields such as pID or
 * pTemplateVector are set as soon as the object exists. Clone methods copy values into freshly
 * built objects rather than sharing them.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace DalnoVan.RdrAccess
{
    /// <summary>
    /// Ten digits packed two per byte into a five-byte buffer, with the first digit of each pair in
    /// the high nibble; mValid records whether SetID accepted the last input.
    /// </summary>
    public class ELDENIA_ID
    {
        public const int ELDENIA_LEN_ID = 5;
        public unsafe byte* pBCD;
        private bool mValid;

        /// <summary>
        /// Nothing is written into the new buffer here. GetID before a successful SetID therefore
        /// shows whatever bytes the buffer holds, and IsValid is false.
        /// </summary>
        public unsafe ELDENIA_ID()
        {
            this.pBCD = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_ID);
        }

        /// <summary>
        /// Stores up to ten digits as packed BCD, padded with leading zeros; A to F pass while
        /// CEldeniaGlobals.allowHexID is set, and an all-zero id only while allowZeroID is set.
        /// Anything else throws and leaves the id invalid.
        /// </summary>
        public unsafe void SetID(string sID)
        {
            this.mValid = false;
            // A string longer than ten characters is rejected here, before any padding or digit
            // check.
            if (string.IsNullOrEmpty(sID) || sID.Length > 2 * ELDENIA_LEN_ID)
            {
                throw new ArgumentException("Invalid ID: " + sID);
            }
            // Upper-casing lets lower-case hex letters through. Padding makes the string exactly
            // ten digits, so "12a" becomes "000000012A".
            string digits = sID.ToUpperInvariant().PadLeft(2 * ELDENIA_LEN_ID, '0');
            byte[] bcd = new byte[ELDENIA_LEN_ID];
            for (int i = 0; i < digits.Length; i++)
            {
                int nibble = "0123456789ABCDEF".IndexOf(digits[i]);
                if (nibble < 0 || (nibble > 9 && CEldeniaGlobals.allowHexID == 0))
                {
                    throw new ArgumentException("Invalid ID: " + sID);
                }
                // Even positions fill the high nibble and odd positions the low nibble of byte i /
                // 2, so "000000012A" gives the bytes 00 00 00 01 2A. The new array starts at zero,
                // so OR-ing each nibble in is enough.
                bcd[i / 2] |= (byte)(i % 2 == 0 ? nibble << 4 : nibble);
            }
            // The test runs on the padded string, so "0", "00" and "0000000000" all count as the
            // zero id.
            if (CEldeniaGlobals.allowZeroID == 0 && digits.Trim('0').Length == 0)
            {
                throw new ArgumentException("Invalid ID: " + sID);
            }
            // pBCD is written only after every check passes, so a rejected input keeps the
            // previous id's bytes even though IsValid turns false.
            Marshal.Copy(bcd, 0, (IntPtr)this.pBCD, ELDENIA_LEN_ID);
            this.mValid = true;
        }

        /// <summary>
        /// False until SetID has stored an id, and again after it rejected one.
        /// </summary>
        public bool IsValid()
        {
            return this.mValid;
        }

        /// <summary>
        /// Allocates a new buffer and copies the five bytes and the valid flag, so the copy and the
        /// original can be changed and disposed separately.
        /// </summary>
        public unsafe ELDENIA_ID Clone()
        {
            ELDENIA_ID copy = new ELDENIA_ID();
            Buffer.MemoryCopy(this.pBCD, copy.pBCD, ELDENIA_LEN_ID, ELDENIA_LEN_ID);
            copy.mValid = this.mValid;
            return copy;
        }

        /// <summary>
        /// With sbSuppressLeadingZeros, only the leading '0' characters are dropped: "0001020"
        /// becomes "1020", and an all-zero ID becomes an empty string.
        /// </summary>
        public unsafe string GetID([MarshalAs(UnmanagedType.U1)] bool sbSuppressLeadingZeros)
        {
            int i;
            char[] chars;
            // CEldeniaReader.BCDtoString turns the five bytes into text; only the zero stripping
            // below happens here.
            string id = CEldeniaReader.BCDtoString(this.pBCD, ELDENIA_LEN_ID);
            if (sbSuppressLeadingZeros)
            {
                chars = id.ToCharArray();
                char ch;
                bool digitSeen;
                StringBuilder builder = new StringBuilder();
                digitSeen = false;
                i = 0;
                // An empty string from the conversion skips the loop and is returned empty.
                if (0 < chars.Length)
                {
                    do
                    {
                        ch = chars[i];
                        // Once a character other than '0' is seen, later zeros are kept.
                        if (ch != '0' || digitSeen)
                        {
                            builder.Append(ch);
                            digitSeen = true;
                        }
                        i = i + 1;
                    }
                    while (i < chars.Length);
                }
                id = builder.ToString();
            }
            return id;
        }

        /// <summary>
        /// Same as GetID(false), so leading zeros are kept.
        /// </summary>
        public string GetID()
        {
            return this.GetID(false);
        }

        public unsafe void Dispose()
        {
            if (this.pBCD != null)
            {
                NativeBuffer.Free(this.pBCD);
            }
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Unlike Dispose, this frees nothing and only stops finalization, so pBCD stays allocated.
        /// </summary>
        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// No constructor allocates pBCD, so it has to be assigned from outside before Get reads four
    /// bytes through CEldeniaReader.BCDtoString.
    /// </summary>
    public class ELDENIA_BCD_4
    {
        public unsafe byte* pBCD;

        public unsafe void Dispose()
        {
            if (this.pBCD != null)
            {
                NativeBuffer.Free(this.pBCD);
            }
            GC.SuppressFinalize(this);
        }

        public unsafe string Get()
        {
            return CEldeniaReader.BCDtoString(this.pBCD, 4);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Holds a nine-byte template in a buffer the constructor allocates, plus an optional list of
    /// other templates: ppAvgTmplArray has room for nAvgTmplArrayLen entries, and the first
    /// nAvgTmplSet of them are filled.
    /// </summary>
    public class ELDENIA_TEMPLATE
    {
        public const int ELDENIA_LEN_TEMPLATE = 9;
        public unsafe byte* str;
        public ELDENIA_TEMPLATE[] ppAvgTmplArray;
        public int nAvgTmplArrayLen;
        public int nAvgTmplSet;

        public unsafe ELDENIA_TEMPLATE()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_TEMPLATE);
        }

        /// <summary>
        /// Copies up to nine bytes; the template bytes past the data's end become 0.
        /// </summary>
        public unsafe void Set(byte[] data)
        {
            // A null data throws NullReferenceException at data.Length on the first pass.
            for (int i = 0; i < ELDENIA_LEN_TEMPLATE; i++)
            {
                this.str[i] = i < data.Length ? data[i] : (byte)0;
            }
        }

        /// <summary>
        /// Copies the template bytes; the averaging list is not copied.
        /// </summary>
        public unsafe ELDENIA_TEMPLATE Clone()
        {
            ELDENIA_TEMPLATE copy = new ELDENIA_TEMPLATE();
            Buffer.MemoryCopy(this.str, copy.str, ELDENIA_LEN_TEMPLATE, ELDENIA_LEN_TEMPLATE);
            return copy;
        }

        /// <summary>
        /// Sets the capacity and creates a new array of nulls; nAvgTmplSet is not changed by this
        /// call.
        /// </summary>
        public void InitAvgTmplArray(int nArrayLen)
        {
            this.nAvgTmplArrayLen = nArrayLen;
            this.ppAvgTmplArray = new ELDENIA_TEMPLATE[nArrayLen];
        }

        /// <summary>
        /// Only the capacity goes to 0. The array and nAvgTmplSet stay, and after this
        /// AppendToAvgTmplArray returns 0, because no index is below the capacity.
        /// </summary>
        public void DeleteAvgTmplArray()
        {
            this.nAvgTmplArrayLen = 0;
        }

        /// <summary>
        /// Stores pTmpl at slot nAvgTmplSet and returns the new count, or 0 when there is no array
        /// or it is full. With capacity 3 and two set, the template goes to index 2 and 3 is
        /// returned; a further call stores nothing and returns 0. The reference is stored, not a
        /// copy.
        /// </summary>
        public int AppendToAvgTmplArray(ELDENIA_TEMPLATE pTmpl)
        {
            int count;
            int index;
            ELDENIA_TEMPLATE[] templates = this.ppAvgTmplArray;
            if (templates != null)
            {
                index = this.nAvgTmplSet;
                if (index < this.nAvgTmplArrayLen)
                {
                    templates[index] = pTmpl;
                    count = this.nAvgTmplSet + 1;
                    this.nAvgTmplSet = count;
                    return count;
                }
            }
            return 0;
        }

        /// <summary>
        /// Removes entry nIndex by moving each later entry one slot down and nulling the freed last
        /// slot, then returns the new count. An index outside 0 to nAvgTmplSet - 1, or a missing
        /// array, returns 0. From [A, B, C], removing index 0 gives [B, C, null] and returns 2;
        /// removing the only entry also returns 0.
        /// </summary>
        public int RemoveFromAvgTmplArray(int nIndex)
        {
            if (this.ppAvgTmplArray != null)
            {
                int i;
                int next;
                ELDENIA_TEMPLATE[] templates;
                int count = this.nAvgTmplSet;
                if (nIndex >= 0 && nIndex < count)
                {
                    i = nIndex;
                    // When the last entry is the one removed, there is nothing to shift and only
                    // the nulling below runs.
                    if (nIndex < count - 1)
                    {
                        do
                        {
                            templates = this.ppAvgTmplArray;
                            next = i + 1;
                            templates[i] = templates[next];
                            i = next;
                        }
                        while (i < this.nAvgTmplSet - 1);
                    }
                    this.ppAvgTmplArray[this.nAvgTmplSet - 1] = null;
                    next = this.nAvgTmplSet - 1;
                    this.nAvgTmplSet = next;
                    return next;
                }
            }
            return 0;
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            // The list is dropped only while a capacity is set; the templates in it are not
            // disposed here.
            if (this.nAvgTmplArrayLen != 0)
            {
                this.ppAvgTmplArray = null;
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// The constructor allocates the 32-byte text buffer, so Set can write into it right away.
    /// </summary>
    public class ELDENIA_MESSAGE_TEXT
    {
        public const int ELDENIA_LEN_MESSAGE = 32;
        public unsafe byte* str;

        public unsafe ELDENIA_MESSAGE_TEXT()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_MESSAGE);
        }

        /// <summary>
        /// Stores the text as ASCII, cut to 32 characters; the rest of the buffer is cleared.
        /// </summary>
        public unsafe void Set(string text)
        {
            byte[] ascii = Encoding.ASCII.GetBytes(text);
            for (int i = 0; i < ELDENIA_LEN_MESSAGE; i++)
            {
                this.str[i] = i < ascii.Length ? ascii[i] : (byte)0;
            }
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// This class never allocates pwd; Dispose frees it only when other code has set it.
    /// </summary>
    public class ELDENIA_FK_PASSWORD
    {
        /// <summary>
        /// One byte more than ELDENIA_FK_MAX_PASSWORD_LEN (10), which fits a terminator after the
        /// longest password.
        /// </summary>
        public const int ELDENIA_FK_LEN_PASSWORD = 11;
        public unsafe byte* pwd;
        public const int ELDENIA_FK_MAX_PASSWORDS = 5;
        public static int ELDENIA_FK_MAX_PASSWORD_LEN = 10;

        public unsafe void Dispose()
        {
            if (this.pwd != null)
            {
                NativeBuffer.Free(this.pwd);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Like the FK password, it has no allocating constructor: pwd stays null until assigned
    /// elsewhere, and Dispose then only suppresses finalization.
    /// </summary>
    public class ELDENIA_PASSWORD
    {
        public const int ELDENIA_LEN_PASSWORD = 12;
        public unsafe byte* pwd;

        public unsafe void Dispose()
        {
            if (this.pwd != null)
            {
                NativeBuffer.Free(this.pwd);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// str is not allocated here, so its 21-byte size depends on whoever assigns the pointer.
    /// </summary>
    public class ELDENIA_FK_READY_STRING
    {
        /// <summary>
        /// One byte more than ELDENIA_FK_MAX_READY_STR_LEN (20), which fits a terminator after the
        /// longest ready string.
        /// </summary>
        public const int ELDENIA_FK_LEN_READY_STR = 21;
        public unsafe byte* str;
        public static int ELDENIA_FK_MAX_READY_STR_LEN = 20;

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_READY_STRING
    {
        public const int ELDENIA_LEN_READY_STR = 14;
        public unsafe byte* str;

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// No constructor allocates str, so a new ELDENIA_NAME holds a null pointer;
    /// ELDENIA_EXT_USER_DATA creates one this way.
    /// </summary>
    public class ELDENIA_NAME
    {
        public const int ELDENIA_LEN_USER_NAME = 16;
        public unsafe byte* str;

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_RI_RESERVED
    {
        public const int ELDENIA_LEN_RI_RESERVED = 50;
        public unsafe byte* str;

        /// <summary>
        /// Allocates exactly ELDENIA_LEN_RI_RESERVED bytes; the buffer is not cleared here.
        /// </summary>
        public unsafe ELDENIA_RI_RESERVED()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_RI_RESERVED);
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_DATA_BANK
    {
        public const int ELDENIA_LEN_DATA_BANK = 4096;
        public unsafe byte* str;

        /// <summary>
        /// Allocates ELDENIA_LEN_DATA_BANK bytes; the buffer is not cleared here.
        /// </summary>
        public unsafe ELDENIA_DATA_BANK()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_DATA_BANK);
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Allocates ELDENIA_LEN_FKEY_DATA bytes at construction, the same 4096 as ELDENIA_DATA_BANK;
    /// the constructor does not clear them.
    /// </summary>
    public class ELDENIA_FKEY_DATA
    {
        public const int ELDENIA_LEN_FKEY_DATA = 4096;
        public unsafe byte* str;

        public unsafe ELDENIA_FKEY_DATA()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_FKEY_DATA);
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_PROM_DATE
    {
        public const int ELDENIA_LEN_PROM_DATE = 20;
        public unsafe byte* str;

        public unsafe ELDENIA_PROM_DATE()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_PROM_DATE);
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_PROM_NAME
    {
        public const int ELDENIA_LEN_PROM_NAME = 17;
        public unsafe byte* str;

        public unsafe ELDENIA_PROM_NAME()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_PROM_NAME);
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_CONFIG_TEXT
    {
        public const int ELDENIA_LEN_CONFIG_TEXT = 14;
        public unsafe byte* str;

        public unsafe ELDENIA_CONFIG_TEXT()
        {
            this.str = (byte*)NativeBuffer.Allocate(ELDENIA_LEN_CONFIG_TEXT);
        }

        public unsafe void Dispose()
        {
            if (this.str != null)
            {
                NativeBuffer.Free(this.str);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_PACKED_TIME_INTERVAL
    {
        public a.j be;
        public byte dow;
    }

    public class ELDENIA_EXT_TIME_INTERVAL_IN_MINUTE
    {
        public ushort beg;
        public ushort end;
        public byte dow;
    }

    public class ELDENIA_EXT_TIME_INTERVAL
    {
        public byte hour_beg;
        public byte minute_beg;
        public byte hour_end;
        public byte minute_end;
        public byte dow;
    }

    /// <summary>
    /// pData is not allocated by this class, so it stays null until assigned elsewhere.
    /// </summary>
    public class ELDENIA_UDF
    {
        public const int ELDENIA_LEN_USER_DATA = 24;
        public unsafe byte* pData;

        public unsafe void Dispose()
        {
            if (this.pData != null)
            {
                NativeBuffer.Free(this.pData);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// The constructor fills all ELDENIA_LEN_NUM_XTI intervals, so pTI never holds null slots
    /// after it runs.
    /// </summary>
    public class ELDENIA_EXT_USER_DATA
    {
        public const int ELDENIA_LEN_EXT_UD = 61;
        public const int ELDENIA_LEN_NUM_XTI = 3;
        public const int ELDENIA_LEN_XUD_RESERVED = 2;
        public ELDENIA_EXT_TIME_INTERVAL[] pTI;
        public ushort fkmask;
        public ELDENIA_NAME pName;
        public ELDENIA_UDF pUDF;
        public byte amnesty;
        public uint standoffEnd;

        public ELDENIA_EXT_USER_DATA()
        {
            this.pTI = new ELDENIA_EXT_TIME_INTERVAL[ELDENIA_LEN_NUM_XTI];
            int i = 0;
            do
            {
                this.pTI[i] = new ELDENIA_EXT_TIME_INTERVAL();
                i = i + 1;
            }
            while (i < ELDENIA_LEN_NUM_XTI);
            // ELDENIA_NAME and ELDENIA_UDF allocate nothing when constructed, so pName.str and
            // pUDF.pData remain null here.
            this.pName = new ELDENIA_NAME();
            this.pUDF = new ELDENIA_UDF();
        }
    }

    /// <summary>
    /// Each new record allocates its own ID and template buffers. authorityLevel starts at
    /// ELDENIA_AUTHORITY_NONE and the numeric fields start at 0.
    /// </summary>
    public class ELDENIA_USER_RECORD
    {
        public const int ELDENIA_LEN_USER_REC = 16;
        public ELDENIA_ID pID;
        public ELDENIA_TEMPLATE pTemplateVector;
        public ELDENIA_AUTHORITY_LEVEL authorityLevel;
        public ushort rejectThreshold;
        public byte timeZone;

        public ELDENIA_USER_RECORD()
        {
            this.pTemplateVector = new ELDENIA_TEMPLATE();
            this.pID = new ELDENIA_ID();
            this.authorityLevel = ELDENIA_AUTHORITY_LEVEL.ELDENIA_AUTHORITY_NONE;
            this.rejectThreshold = 0;
            this.timeZone = 0;
        }

        /// <summary>
        /// The new record's own ID and template are replaced by deep copies of this record's, so
        /// the two records share no buffer. Called on an ELDENIA_EXT_USER_RECORD, it still builds a
        /// plain ELDENIA_USER_RECORD, so pXUD is not part of the copy.
        /// </summary>
        public ELDENIA_USER_RECORD Clone()
        {
            ELDENIA_USER_RECORD copy = new ELDENIA_USER_RECORD();
            copy.pID = this.pID.Clone();
            copy.pTemplateVector = this.pTemplateVector.Clone();
            copy.authorityLevel = this.authorityLevel;
            copy.rejectThreshold = this.rejectThreshold;
            copy.timeZone = this.timeZone;
            return copy;
        }
    }

    /// <summary>
    /// Adds the extended block, with its three time intervals, name and user-data objects, to the
    /// base record's ID and template.
    /// </summary>
    public class ELDENIA_EXT_USER_RECORD: ELDENIA_USER_RECORD
    {
        public static int ELDENIA_LEN_EXT_USER_REC = 77;
        public ELDENIA_EXT_USER_DATA pXUD;

        public ELDENIA_EXT_USER_RECORD()
        {
            this.pXUD = new ELDENIA_EXT_USER_DATA();
        }
    }


    /// <summary>
    /// Pairs an ID with a 32-byte message text; the constructor allocates both.
    /// </summary>
    public class ELDENIA_USER_MESSAGE
    {
        public static int ELDENIA_LEN_UM = 37;
        public ELDENIA_ID pID;
        public ELDENIA_MESSAGE_TEXT pMsg;

        public ELDENIA_USER_MESSAGE()
        {
            this.pID = new ELDENIA_ID();
            this.pMsg = new ELDENIA_MESSAGE_TEXT();
        }
    }

    public class ELDENIA_TIME_DATE
    {
        public byte second;
        public byte minute;
        public byte hour;
        public byte day;
        public byte month;
        public byte year;

        [return: MarshalAs(UnmanagedType.U1)]
        public bool IsEquivalentTo(ELDENIA_TIME_DATE pTD)
        {
            bool b = this.second == pTD.second;
            if (b)
            {
                b = this.minute == pTD.minute;
                if (b)
                {
                    b = this.hour == pTD.hour;
                    if (b)
                    {
                        b = this.day == pTD.day;
                        if (b)
                        {
                            b = this.month == pTD.month;
                            if (b)
                            {
                                b = this.year == pTD.year;
                            }
                        }

                    }
                }

            }
            return b;
        }

        public ELDENIA_TIME_DATE()
        {
            this.second = 0;
            this.minute = 0;
            this.hour = 0;
            this.day = 0;
            this.month = 0;
            this.year = 0;
        }
    }

    public class USER_SPECIFIC
    {
        public byte halfsecs;
        public ELDENIA_ID pID;

        public USER_SPECIFIC()
        {
            this.pID = new ELDENIA_ID();
        }
    }

    public class ELDENIA_DISPLAY_MESSAGE
    {
        public int userSpecific;
        public USER_SPECIFIC pUserSpecificUnion;
        public ELDENIA_MESSAGE_TEXT pMsg;

        /// <summary>
        /// Both objects are created whatever userSpecific holds, so pUserSpecificUnion and pMsg are
        /// non-null after construction.
        /// </summary>
        public ELDENIA_DISPLAY_MESSAGE()
        {
            this.userSpecific = 0;
            this.pUserSpecificUnion = new USER_SPECIFIC();
            this.pMsg = new ELDENIA_MESSAGE_TEXT();
        }
    }

    public class ELDENIA_BELL_SCHEDULE_ELEMENT
    {
        public byte min;
        public byte hour;
        public byte dur;
        public byte dowMask;

        public ELDENIA_BELL_SCHEDULE_ELEMENT()
        {
            this.min = 0;
            this.hour = 0;
            this.dur = 0;
            this.dowMask = 0;
        }
    }

    public class ELDENIA_TIME_ZONE_INTERVAL
    {
        public byte start;
        public byte stop;
        public byte dowMask;

        public ELDENIA_TIME_ZONE_INTERVAL Clone()
        {
            ELDENIA_TIME_ZONE_INTERVAL copy = new ELDENIA_TIME_ZONE_INTERVAL();
            copy.start = this.start;
            copy.stop = this.stop;
            copy.dowMask = this.dowMask;
            return copy;
        }
    }

    public class ELDENIA_HOLIDAY_ELEMENT
    {
        public const int ELDENIA_NUM_DAYS = 31;
        public int[] day;

        /// <summary>
        /// Each month holds 31 day flags, all 0 at first; ELDENIA_TIME_ZONE_TABLE sets each flag to
        /// 1 or 0.
        /// </summary>
        public ELDENIA_HOLIDAY_ELEMENT()
        {
            this.day = new int[ELDENIA_NUM_DAYS];
        }

        public ELDENIA_HOLIDAY_ELEMENT Clone()
        {
            int i;
            ELDENIA_HOLIDAY_ELEMENT copy = new ELDENIA_HOLIDAY_ELEMENT();
            i = 0;
            int[] days = copy.day;
            do
            {
                days[i] = this.day[i];
                i = i + 1;
            }
            while (i < ELDENIA_NUM_DAYS);
            return copy;
        }
    }

    public class ELDENIA_TIME_ZONE_ELEMENT
    {
        /// <summary>
        /// The day constants are single bits that can be OR-ed into a dowMask: Monday to Friday is
        /// 2 + 4 + 8 + 16 + 32 = 62, and adding 128 gives 190.
        /// </summary>
        public const int ELDENIA_NUM_TIME_ZONE_INTERVALS = 4;
        public const int ELDENIA_SUNDAY = 1;
        public const int ELDENIA_MONDAY = 2;
        public const int ELDENIA_TUESDAY = 4;
        public const int ELDENIA_WEDNESDAY = 8;
        public const int ELDENIA_THURSDAY = 16;
        public const int ELDENIA_FRIDAY = 32;
        public const int ELDENIA_SATURDAY = 64;
        public const int ELDENIA_HOLIDAY = 128;
        public ELDENIA_TIME_ZONE_INTERVAL[] ptzInterval;

        public ELDENIA_TIME_ZONE_ELEMENT()
        {
            this.ptzInterval = new ELDENIA_TIME_ZONE_INTERVAL[ELDENIA_NUM_TIME_ZONE_INTERVALS];
            int i = 0;
            do
            {
                this.ptzInterval[i] = new ELDENIA_TIME_ZONE_INTERVAL();
                i = i + 1;
            }
            while (i < ELDENIA_NUM_TIME_ZONE_INTERVALS);
        }

        /// <summary>
        /// sInterval is 1-based. The unsigned compare accepts 1 to 4, and turns 0 or a negative
        /// number into a large value, so those, like 5 and above, are ignored without error.
        /// sInterval 1 writes ptzInterval[0].
        /// </summary>
        public void SetInterval(int sInterval, byte sStart, byte sStop, byte sDOWMask)
        {
            if ((uint)(sInterval - 1) <= 3u)
            {
                int num = sInterval - 1;
                this.ptzInterval[num].start = sStart;
                this.ptzInterval[num].stop = sStop;
                this.ptzInterval[num].dowMask = sDOWMask;
            }
        }

        /// <summary>
        /// Uses the same 1 to 4 range as SetInterval, and gives null outside it or when there is no
        /// array. The stored object itself is returned, so changing it changes this element.
        /// </summary>
        public ELDENIA_TIME_ZONE_INTERVAL GetInterval(int sInterval)
        {
            ELDENIA_TIME_ZONE_INTERVAL interval = null;
            if (this.ptzInterval != null && (uint)(sInterval - 1) <= 3u)
            {
                interval = this.ptzInterval[sInterval - 1];
            }
            return interval;
        }

        /// <summary>
        /// Builds new interval objects and copies their three bytes, so the clone shares nothing
        /// with this element.
        /// </summary>
        public ELDENIA_TIME_ZONE_ELEMENT Clone()
        {
            int i;
            ELDENIA_TIME_ZONE_INTERVAL interval;
            ELDENIA_TIME_ZONE_INTERVAL source;
            ELDENIA_TIME_ZONE_ELEMENT copy = new ELDENIA_TIME_ZONE_ELEMENT();
            i = 0;
            ELDENIA_TIME_ZONE_INTERVAL[] intervals = copy.ptzInterval;
            do
            {
                source = this.ptzInterval[i];
                interval = new ELDENIA_TIME_ZONE_INTERVAL();
                interval.start = source.start;
                interval.stop = source.stop;
                interval.dowMask = source.dowMask;
                intervals[i] = interval;
                i = i + 1;
            }
            while (i < ELDENIA_NUM_TIME_ZONE_INTERVALS);
            return copy;
        }
    }

    /// <summary>
    /// Holds 12 months of holiday flags and 60 time zone elements of four intervals each; the
    /// constructor creates all of them.
    /// </summary>
    public class ELDENIA_TIME_ZONE_TABLE
    {
        public const int ELDENIA_NUM_MONTHS = 12;
        public const int ELDENIA_NUM_TIME_ZONE_TABLE_ITEMS = 60;
        public ELDENIA_HOLIDAY_ELEMENT[] holiday;
        public ELDENIA_TIME_ZONE_ELEMENT[] timeZone;

        /// <summary>
        /// Month 1 to 12 and day 1 to 31 are checked only against those ranges, not against the
        /// calendar, so (2, 31) still sets a flag. Values outside the ranges are ignored silently.
        /// </summary>
        public void SetHoliday(int sMonth, int sDay)
        {
            if ((uint)(sMonth - 1) <= 11u && (uint)(sDay - 1) <= 30u)
            {
                this.holiday[sMonth - 1].day[sDay - 1] = 1;
            }
        }

        /// <summary>
        /// Uses the same checks as SetHoliday but writes 0, so clearing a day that was never set
        /// changes nothing.
        /// </summary>
        public void ClearHoliday(int sMonth, int sDay)
        {
            if ((uint)(sMonth - 1) <= 11u && (uint)(sDay - 1) <= 30u)
            {
                this.holiday[sMonth - 1].day[sDay - 1] = 0;
            }
        }

        /// <summary>
        /// Like SetTimeZoneInterval, sElement is 1-based from 1 to 60; anything else gives null.
        /// </summary>
        public ELDENIA_TIME_ZONE_ELEMENT GetTimezoneElement(int sElement)
        {
            ELDENIA_TIME_ZONE_ELEMENT element = null;
            if (this.timeZone != null && (uint)(sElement - 1) <= 59u)
            {
                element = this.timeZone[sElement - 1];
            }
            return element;
        }

        /// <summary>
        /// Only the zone number, 1 to 60, is checked here. The interval number is left to
        /// ELDENIA_TIME_ZONE_ELEMENT.SetInterval, which ignores values outside 1 to 4.
        /// </summary>
        public void SetTimeZoneInterval(int sTimeZone, int sInterval, byte sStart, byte sStop, byte sDOWMask)
        {
            if ((uint)(sTimeZone - 1) <= 59u)
            {
                this.timeZone[sTimeZone - 1].SetInterval(sInterval, sStart, sStop, sDOWMask);
            }
        }

        public ELDENIA_TIME_ZONE_TABLE()
        {
            this.holiday = new ELDENIA_HOLIDAY_ELEMENT[ELDENIA_NUM_MONTHS];
            int i;
            int j = 0;
            do
            {
                this.holiday[j] = new ELDENIA_HOLIDAY_ELEMENT();
                j = j + 1;
            }
            while (j < ELDENIA_NUM_MONTHS);
            this.timeZone = new ELDENIA_TIME_ZONE_ELEMENT[ELDENIA_NUM_TIME_ZONE_TABLE_ITEMS];
            i = 0;
            do
            {
                this.timeZone[i] = new ELDENIA_TIME_ZONE_ELEMENT();
                i = i + 1;
            }
            while (i < ELDENIA_NUM_TIME_ZONE_TABLE_ITEMS);
        }

        /// <summary>
        /// The constructor fills the copy with fresh objects, and the loops then replace them with
        /// clones of this table's months and zones, so the two tables share nothing.
        /// </summary>
        public ELDENIA_TIME_ZONE_TABLE Clone()
        {
            int i;
            int j;
            ELDENIA_TIME_ZONE_TABLE copy = new ELDENIA_TIME_ZONE_TABLE();
            j = 0;
            ELDENIA_TIME_ZONE_ELEMENT[] elements;
            ELDENIA_HOLIDAY_ELEMENT[] holidays = copy.holiday;
            do
            {
                holidays[j] = this.holiday[j].Clone();
                j = j + 1;
            }
            while (j < ELDENIA_NUM_MONTHS);
            i = 0;
            elements = copy.timeZone;
            do
            {
                elements[i] = this.timeZone[i].Clone();
                i = i + 1;
            }
            while (i < ELDENIA_NUM_TIME_ZONE_TABLE_ITEMS);
            return copy;
        }
    }

    public class ELDENIA_BELL_SCHEDULE_TABLE
    {
        public const int ELDENIA_NUM_BELL_SCHEDULE_ITEMS = 100;
        public ELDENIA_BELL_SCHEDULE_ELEMENT[] bell;

        /// <summary>
        /// All 100 elements are created with every field at 0, so no slot is ever null.
        /// </summary>
        public ELDENIA_BELL_SCHEDULE_TABLE()
        {
            this.bell = new ELDENIA_BELL_SCHEDULE_ELEMENT[ELDENIA_NUM_BELL_SCHEDULE_ITEMS];
            int i = 0;
            do
            {
                this.bell[i] = new ELDENIA_BELL_SCHEDULE_ELEMENT();
                i = i + 1;
            }
            while (i < ELDENIA_NUM_BELL_SCHEDULE_ITEMS);
        }
    }

    public class ELDENIA_STATUS
    {
        public byte sysStat0;
        public byte sysStat1;
        public byte monStat;
        public int h_read;
        public int led1;
        public int led2;
        public int led3;
        public int led4;
        public int any_key;
        public int aux_out1;
        public int aux_out2;
        public int res_sys;
        public int verify_rdy;
        public int rslts_rdy;
        public int failed_cmd;
        public int dlog_rdy;
        public int id_nim;
        public int cmd_bsy;
        public int kp_id;
        public int tmpr_st;
        public int aux_in2;
        public int aux_st;
        public int aux_in1;
        public int door_st;
        public int rex_st;
        public int lock_st;
        public int auxo_st;
    }

    public class ELDENIA_READER_INFO
    {
        public ELDENIA_MODEL model;
        public ELDENIA_MEMORY_OPTIONS memory;
        public ELDENIA_PROM_DATE pPromDate;
        public ELDENIA_PROM_NAME pPromName;
        public uint sn;
        public byte snp;
        public ushort userCap;
        public ushort dlogCap;
        public ushort usersEnrolled;
        public ushort dlogsPresent;
        public ELDENIA_CONFIG_TEXT pConfig;
        public ELDENIA_ADAPTOR_TYPE adaptorType;
        public byte altProm;
        public byte UCapExtByte;
        public byte UNumExtByte;
        public unsafe byte* raw;

        /// <summary>
        /// raw gets 102 bytes, and the prom date, prom name and config text objects allocate their
        /// own 20, 17 and 14 bytes.
        /// </summary>
        public unsafe ELDENIA_READER_INFO()
        {
            this.raw = (byte*)NativeBuffer.Allocate(102);
            this.pPromDate = new ELDENIA_PROM_DATE();
            this.pPromName = new ELDENIA_PROM_NAME();
            this.pConfig = new ELDENIA_CONFIG_TEXT();
        }

        /// <summary>
        /// Frees only raw. pPromDate, pPromName and pConfig have their own Dispose, which this
        /// method does not call.
        /// </summary>
        public unsafe void Dispose()
        {
            if (this.raw != null)
            {
                NativeBuffer.Free(this.raw);
            }
            GC.SuppressFinalize(this);
        }

        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }

    public class ELDENIA_CALIBRATION_DATA
    {
        public ushort exposure;
        public short row;
        public short col;
    }

    public class ELDENIA_RESULTS
    {
        public ELDENIA_ID pID;
        public ushort score;

        public ELDENIA_RESULTS()
        {
            this.pID = new ELDENIA_ID();
            this.score = 0;
        }
    }

    public class ELDENIA_LAST_TEMPLATE
    {
        public ushort score;
        public ELDENIA_TEMPLATE pTemplateVector;

        /// <summary>
        /// Only the template buffer is allocated; score starts at 0 as the field default.
        /// </summary>
        public ELDENIA_LAST_TEMPLATE()
        {
            this.pTemplateVector = new ELDENIA_TEMPLATE();
        }
    }

    /// <summary>
    /// One event from the reader's log. taCode is text, so callers can append it to a string.
    /// </summary>
    public class ELDENIA_DATALOG
    {
        public ELDENIA_DATALOG_FORMAT format;
        public ELDENIA_ID pOperand;
        public ELDENIA_ID pOperator;
        public ELDENIA_TIME_DATE pTimestamp;
        public string taCode;

        /// <summary>
        /// format starts as ELDENIA_DLF_NONE and taCode as an empty string, not null; each of the
        /// two IDs allocates its own five-byte buffer.
        /// </summary>
        public ELDENIA_DATALOG()
        {
            this.format = ELDENIA_DATALOG_FORMAT.ELDENIA_DLF_NONE;
            this.pOperand = new ELDENIA_ID();
            this.pOperator = new ELDENIA_ID();
            this.pTimestamp = new ELDENIA_TIME_DATE();
            this.taCode = "";
        }
    }

    public class ELDENIA_SETUP_DATA
    {
        public byte accountingMode;
    }

}

namespace a
{
    /// <summary>
    /// Plain placeholder for a type whose name is obfuscated; it holds nothing.
    /// </summary>
    public class j
    {
    }
}
