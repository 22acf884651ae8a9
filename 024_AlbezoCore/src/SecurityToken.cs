/*
 * Carries a resource id, a token id and a token type. It stores the type internally as the
 * SecurityTokenType enum and exposes it through Type as a one-letter code. The class is
 * serializable. The parameterless constructor leaves both ids null and the type at the enum's
 * default, Enterprise.
 */
using System;

namespace Albezo.Core
{

    [Serializable()]
    public class SecurityToken
    {
        /// <summary>
        /// Members are numbered from 0 in order, so Enterprise is 0 and an unset token reads as
        /// Enterprise. UNKNOWN is fixed at 99.
        /// </summary>
        public enum SecurityTokenType
        {
            Enterprise,
            SystemManager,
            ReportDesigner,
            Portal,
            GuestAccess,
            WebService,
            Mobile,
            UNKNOWN = 99
        }

        private SecurityTokenType _Type;

        private string _ResourceId;

        public string ResourceId
        {
            get
            {
                return _ResourceId;
            }
            set
            {
                _ResourceId = value;
            }
        }

        private string _TokenId;

        public string TokenId
        {
            get
            {
                return _TokenId;
            }
            set
            {
                _TokenId = value;
            }
        }

        /// <summary>
        /// The getter and setter are mirror tables, so W, S, R, P, G and ? each round-trip to the
        /// same member. Mobile has no letter and reads as an empty string. The setter stores any
        /// unrecognised letter as UNKNOWN, which also reads as empty. Matching is case-sensitive,
        /// so "w" becomes UNKNOWN.
        /// </summary>
        public string Type
        {
            get
            {
                string strReturn;
                switch (_Type)
                {
                    case SecurityTokenType.Enterprise:
                        strReturn = "W";
                        break;
                    case SecurityTokenType.SystemManager:
                        strReturn = "S";
                        break;
                    case SecurityTokenType.ReportDesigner:
                        strReturn = "R";
                        break;
                    case SecurityTokenType.Portal:
                        strReturn = "P";
                        break;
                    case SecurityTokenType.GuestAccess:
                        strReturn = "G";
                        break;
                    case SecurityTokenType.WebService:
                        strReturn = "?";
                        break;
                    case SecurityTokenType.UNKNOWN:
                        strReturn = string.Empty;
                        break;
                    default:
                        strReturn = string.Empty;
                        break;

                }
                return strReturn;
            }
            set
            {
                switch (value)
                {
                    case "W":
                        _Type = SecurityTokenType.Enterprise;
                        break;
                    case "S":
                        _Type = SecurityTokenType.SystemManager;
                        break;
                    case "R":
                        _Type = SecurityTokenType.ReportDesigner;
                        break;
                    case "P":
                        _Type = SecurityTokenType.Portal;
                        break;
                    case "G":
                        _Type = SecurityTokenType.GuestAccess;
                        break;
                    case "?":
                        _Type = SecurityTokenType.WebService;
                        break;
                    default:
                        _Type = SecurityTokenType.UNKNOWN;
                        break;
                }
            }
        }

        /// <summary>
        /// Tokenid fills TokenId, and the type is stored as the enum member rather than its letter.
        /// </summary>
        public SecurityToken(string ResourceId, string Tokenid, SecurityTokenType Type)
        {
            _ResourceId = ResourceId;
            _TokenId = Tokenid;
            _Type = Type;
        }

        public SecurityToken()
        {
        }
    }
}
