/*
 * Holds one error state: a kind from ELDENIA_ERROR, a numeric code, and the file and line where it
 * was set. Constructors either clear the state or copy it from another instance. Derived classes
 * record errors through the protected _SetError overloads, and ClearError resets the kind to
 * ELDENIA_ERROR_NONE with file "None". IsSuccess looks only at the kind.
 */
using System;

namespace DalnoVan.RdrAccess
{
    public class CEldeniaErrorBase
    {
        private ELDENIA_ERROR m_error;
        private int m_errcode;
        private string m_errfile;
        private int m_errline;

        public CEldeniaErrorBase(ELDENIA_ERROR err, int code)
        {
            ClearError();
            m_error = err;
            m_errcode = code;
        }

        public CEldeniaErrorBase(ELDENIA_ERROR err)
        {
            ClearError();
            m_error = err;
            m_errcode = 0;
        }

        /// <summary>
        /// Copies all four fields, including file and line, and does not call ClearError first.
        /// </summary>
        public CEldeniaErrorBase(CEldeniaErrorBase ebp)
        {
            CopyErrorInfo(ebp);
        }

        public CEldeniaErrorBase()
        {
            ClearError();
        }

        public ELDENIA_ERROR GetError()
        {
            return m_error;
        }

        /// <summary>
        /// The stored int is cast to uint, so a stored -1 is returned as 4294967295.
        /// </summary>
        public uint GetErrorCode()
        {
            return (uint)m_errcode;
        }

        public string GetErrorFile()
        {
            return m_errfile;
        }

        public int GetErrorLine()
        {
            return m_errline;
        }

        /// <summary>
        /// Returns 1 only when the error kind is ELDENIA_ERROR_NONE; a nonzero code alone does not
        /// make this 0.
        /// </summary>
        public int IsSuccess()
        {
            return (m_error == ELDENIA_ERROR.ELDENIA_ERROR_NONE) ? 1 : 0;
        }

        /// <summary>
        /// Three of the constructors call this. When a derived class overrides it, the override
        /// runs there before the derived constructor's own body.
        /// </summary>
        public virtual void ClearError()
        {
            m_errfile = "None";
            m_errline = 0;
            m_error = ELDENIA_ERROR.ELDENIA_ERROR_NONE;
            m_errcode = 0;
        }

        public int CopyErrorInfo(CEldeniaErrorBase b)
        {
            m_errcode = b.m_errcode;
            m_error = b.m_error;
            m_errline = b.m_errline;
            m_errfile = b.m_errfile;
            return 0;
        }

        /// <summary>
        /// Sets only the kind and the code; file and line keep whatever was stored before.
        /// </summary>
        private int _SetError(ELDENIA_ERROR err, int code)
        {
            m_error = err;
            m_errcode = code;
            return 0;
        }

        protected virtual int _SetError(string file, int line, ELDENIA_ERROR err)
        {
            return this._SetError(file, line, err, 0);
        }

        /// <summary>
        /// File and line are stored first. With code 0, every branch of the switch stores err with
        /// code 0, so ELDENIA_ERROR_WINDOWS and ELDENIA_ERROR_WINSOCK end up the same as any other
        /// kind. A nonzero code is stored as given. The result is 0 in every case.
        /// </summary>
        protected virtual int _SetError(string file, int line, ELDENIA_ERROR err, int code)
        {
            m_errfile = file;
            m_errline = line;
            if (code == 0)
            {
                switch (err)
                {
                    case ELDENIA_ERROR.ELDENIA_ERROR_WINDOWS:
                        {
                            return _SetError(ELDENIA_ERROR.ELDENIA_ERROR_WINDOWS, 0);
                        }
                    case ELDENIA_ERROR.ELDENIA_ERROR_WINSOCK:
                        {
                            return _SetError(ELDENIA_ERROR.ELDENIA_ERROR_WINSOCK, 0);
                        }
                    default:
                        {
                            return this._SetError(err, 0);
                        }
                }
            }
            else
            {
                return this._SetError(err, code);
            }
        }

        /// <summary>
        /// Only suppresses finalization; the stored error stays as it is.
        /// </summary>
        public void Release()
        {
            GC.SuppressFinalize(this);
        }
    }
}
