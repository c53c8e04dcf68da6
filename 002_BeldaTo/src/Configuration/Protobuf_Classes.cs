/*
 * Defines the protobuf-net message contracts this program exchanges. Request classes mostly carry
 * a short Version and a U_EP credential object, and result classes carry a Result string or
 * Success flag with an ErrorString and payload arrays. Only properties marked ProtoMember are
 * encoded, keyed by their tag numbers. The UserName and EncryptedPassword properties found on many
 * classes are not encoded: they read through to UEP and create it on first write. Several classes
 * hold parallel arrays whose lengths and index alignment nothing here checks, and Array_of_
 * wrappers carry nested rows.
 */
using System;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using ProtoBuf;


using System.Threading;

namespace BeldaTo {
    #region Protobuf_Classes
    /// <summary>
    /// Request with two independent credential slots, UEP and UEPToCheck, plus a string array of
    /// tags. The ProtoMember numbers are the wire field numbers, so renumbering or reusing one
    /// breaks decoding by any peer built against the old numbers.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Check_Tag_Access {
        /// <summary>
        /// Version is a short at tag 1 in every class here that has one; protobuf-net omits a value
        /// of 0 when writing, and the field then reads back as 0.
        /// </summary>
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal U_EP UEPToCheck { get; set; }
        [ProtoMember(4)]
        internal string[] Tags { get; set; }

        /// <summary>
        /// Returns an empty string instead of throwing when UEP was never set or was absent from
        /// the received message; without the null test, reading the name from such a message would
        /// throw a NullReferenceException.
        /// </summary>
        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            // Creates UEP on first use, passing the value as the first constructor argument and an
            // empty string as the second; later sets change the existing object. Example: UserName
            // = "op" then EncryptedPassword = "x" gives one U_EP built with ("op", "") whose
            // EncryptedPassword is then set to "x", not two objects.
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        /// <summary>
        /// Works over the same UEP object as UserName, so the two properties always share one
        /// credential instance.
        /// </summary>
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            // On a message with no UEP this builds one with an empty first argument and the value
            // second, and a later UserName set fills in that same object.
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }

        /// <summary>
        /// Same pattern but bound only to UEPToCheck; writing the ...ToCheck properties never
        /// creates or changes UEP, and the UEP-based properties never touch UEPToCheck.
        /// </summary>
        internal string UserNameToCheck {
            get {
                if (UEPToCheck == null) {
                    return "";
                } else {
                    return UEPToCheck.UserName;
                }
            }
            // A null value still allocates a U_EP here, because the null test is on UEPToCheck,
            // not on the value being assigned.
            set {
                if (UEPToCheck == null) {
                    UEPToCheck = new U_EP(value, "");
                } else {
                    UEPToCheck.UserName = value;
                }

            }
        }
        /// <summary>
        /// Returns "" while UEPToCheck is null, so an empty result from this getter alone does not
        /// show whether a second credential was sent.
        /// </summary>
        internal string EncryptedPasswordToCheck {
            get {
                if (UEPToCheck == null) {
                    return "";
                } else {
                    return UEPToCheck.EncryptedPassword;
                }
            }
            set {
                if (UEPToCheck == null) {
                    UEPToCheck = new U_EP("", value);
                } else {
                    UEPToCheck.EncryptedPassword = value;
                }
            }
        }
    }


    /// <summary>
    /// Request carrying one credential and a list of tag names; protobuf-net does not write an
    /// empty array, so a zero-length TagNames deserializes as null and readers must treat null as
    /// empty.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Sync_Read_Tags {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string[] TagNames { get; set; }

        /// <summary>
        /// Reading UserName never creates UEP; only the setters do, so a read-only caller leaves an
        /// absent credential absent when the message is re-sent.
        /// </summary>
        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }




    /// <summary>
    /// Response with a Version but no credential and no Result or ErrorString; any per-item status
    /// is carried only in Errors.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Sync_Read_Tags_Response {
        [ProtoMember(1)]
        internal short Version { get; set; }
        /// <summary>
        /// FENREVELValues and Errors are two parallel arrays; nothing in this class enforces equal
        /// lengths, so whoever fills or reads them must keep each index matched across both.
        /// </summary>
        [ProtoMember(2)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        /// <summary>
        /// Each Errors entry is a plain int; a reader taking Errors[i] for FENREVELValues[i] must
        /// first check that both arrays have at least i+1 entries.
        /// </summary>
        [ProtoMember(3)]
        internal int[] Errors { get; set; }
    }



    /// <summary>
    /// Request naming items by string, tied to an InstanceGUID and an int Timeout; a Timeout of 0
    /// is not written and reads back as 0.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Set_Read_OPC_Items {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        /// <summary>
        /// InstanceGUID is a string, not a Guid, so nothing in the encoding checks its format.
        /// </summary>
        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }
        [ProtoMember(4)]
        internal string[] OPCItems { get; set; }
        [ProtoMember(5)]
        internal int Timeout { get; set; }

        /// <summary>
        /// These credential wrappers are copied into each request class rather than shared, so a
        /// change to their null handling must be repeated in every copy.
        /// </summary>
        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }

    /// <summary>
    /// Carries only the credential and InstanceGUID, at the same tags 1-3 as Set_Read_OPC_Items;
    /// the receiving code, not the bytes, decides which class a message is read as.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Get_Read_OPC_Items {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
    /// <summary>
    /// Result with a string Result rather than a bool Success; Nodes reads back as null when the
    /// sender had an empty array.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Connected_Nodes {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal string[] Nodes { get; set; }
    }



    /// <summary>
    /// Uses a string Result like Connected_Nodes. Classes here differ between string Result and
    /// bool Success, so callers must check the field the class actually has.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Read_OPCItems_Results {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        /// <summary>
        /// QualityAsInt is parallel to FENREVELValues, one quality code per value at the same index.
        /// </summary>
        [ProtoMember(4)]
        internal int[] QualityAsInt { get; set; }
    }
    /// <summary>
    /// Result with three arrays meant to be read by index together; a value's timestamp and quality
    /// sit at the same index only if the sender filled them that way, since nothing here checks
    /// lengths.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Get_Tag_Values_Result {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal string[] ValuesAsStrings { get; set; }
        [ProtoMember(4)]
        internal string[] TimestampsAsStrings { get; set; }
        /// <summary>
        /// Qualities holds one bool per entry, unlike the int codes in QualityAsInt elsewhere;
        /// every element of a repeated field is written, false included, so positions survive
        /// encoding.
        /// </summary>
        [ProtoMember(5)]
        internal bool[] Qualities { get; set; }
    }

    /// <summary>
    /// Browse request with DriverName and ProgramName strings and a GetABTags flag; a false flag is
    /// not written and reads back as false.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class AB_Browse {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string DriverName { get; set; }
        [ProtoMember(4)]
        internal bool GetABTags { get; set; }
        [ProtoMember(5)]
        internal string ProgramName { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        /// <summary>
        /// The value is stored in UEP exactly as given; this class neither encrypts nor decrypts
        /// it.
        /// </summary>
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
    /// <summary>
    /// Result listing browse entries as nested AB_Browse_Tag messages, one per array element.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class AB_Browse_Result {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal AB_Browse_Tag[] ABTags { get; set; }
    }
    /// <summary>
    /// ProgramAndTag and Tag are separate strings that are not derived from each other here, so the
    /// sender must keep them consistent alongside LogixType.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class AB_Browse_Tag {
        [ProtoMember(1)]
        internal string ProgramAndTag { get; set; }
        [ProtoMember(2)]
        internal string LogixType { get; set; }
        [ProtoMember(3)]
        internal string Tag { get; set; }
    }


    /// <summary>
    /// Write request with an item list, matching values and an int Timeout at tag 6; the credential
    /// sits at tag 2 as in the read request.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Set_Write_OPC_Items {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }
        /// <summary>
        /// OPCItems and FENREVELValues are parallel: each value is meant for the item at the same
        /// index.
        /// </summary>
        [ProtoMember(4)]
        internal string[] OPCItems { get; set; }
        /// <summary>
        /// If this array is shorter than OPCItems, the trailing items have no value; the class
        /// accepts any pair of lengths.
        /// </summary>
        [ProtoMember(5)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        [ProtoMember(6)]
        internal int Timeout { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }

    /// <summary>
    /// Write result reporting int codes in QualityAsInt without echoing back the values written.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Write_OPCItems_Results {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }

        [ProtoMember(3)]
        internal int[] QualityAsInt { get; set; }
    }
    /// <summary>
    /// Single-value result. A null FENREVELValue is not written and reads back as null, so readers
    /// must test it before use even when Result reports success.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Result_FENREVELValue {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value FENREVELValue { get; set; }        
    }

    /// <summary>
    /// Keeps the three fields of Result_FENREVELValue at the same tags and adds UEP at tag 4;
    /// protobuf parsers skip unknown fields, so a reader using Result_FENREVELValue still gets the
    /// first three.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Result_FENREVELValue_with_U_EP {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value FENREVELValue { get; set; }
        [ProtoMember(4)]
        internal U_EP UEP { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        /// <summary>
        /// Like the other wrappers, this only reads through UEP; it returns "" rather than null
        /// while UEP is absent.
        /// </summary>
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }


    /// <summary>
    /// Array form of Result_FENREVELValue, with the values repeated at tag 3.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Result_FENREVELValues {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value[] FENREVELValues { get; set; } 
    }
    /// <summary>
    /// Adds UEP at tag 4 to Result_FENREVELValues, the same way Result_FENREVELValue_with_U_EP
    /// extends its single-value form.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Result_FENREVELValues_with_U_EP {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        [ProtoMember(4)]
        internal U_EP UEP { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }

    /// <summary>
    /// Row result that also carries StringValues and a ReturnAsObjects flag. This class does not
    /// choose which payload a reader uses, and a false flag is omitted and reads back as false.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Result_Rows_FENREVEL_Values {
        [ProtoMember(1)]
        internal string Result { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        /// <summary>
        /// RowsOfFENREVELValues exists because protobuf cannot encode an array of arrays directly;
        /// each row is wrapped in Array_of_FENREVEL_Values to give a nested message per row.
        /// </summary>
        [ProtoMember(3)]
        internal Array_of_FENREVEL_Values[] RowsOfFENREVELValues { get; set; }
        [ProtoMember(4)]
        internal string[] StringValues { get; set; }
        [ProtoMember(5)]
        internal bool ReturnAsObjects { get; set; }
    }
    /// <summary>
    /// Wrapper that turns one array of values into one protobuf message, so lists of rows can be
    /// nested; an empty row and a null row both arrive with FENREVELValues as null.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Array_of_FENREVEL_Values {
        [ProtoMember(1)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        /// <summary>
        /// protobuf-net calls this parameterless constructor when it creates the object during
        /// deserialization; without it, a class with only the array constructor would need extra
        /// protobuf-net options.
        /// </summary>
        public Array_of_FENREVEL_Values() {

        }
        /// <summary>
        /// Stores the caller's array reference, not a copy, so later changes to that array show up
        /// in this row until it is serialized.
        /// </summary>
        public Array_of_FENREVEL_Values(FENREVEL_Value[] TheFENREVELValues) {
            this.FENREVELValues = TheFENREVELValues;
        }
    }
    /// <summary>
    /// Request carrying rows of values as wrapped arrays plus a FromRESTAPI flag that is not
    /// written when false.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Set_Values {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal Array_of_FENREVEL_Values[] RowsOfFENREVELValues { get; set; }
        [ProtoMember(4)]
        internal bool FromRESTAPI { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }

            }
        }
    }
    /// <summary>
    /// Flat, single-row form of Set_Values: a plain value array with no row wrappers and no
    /// FromRESTAPI flag.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Set_With_FENREVEL_Values {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }

            }
        }
    }
    /// <summary>
    /// Request that reuses the credential wrappers and carries an array of T_F_Data entries at tag
    /// 3.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class T_F {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal T_F_Data[] TFDatas { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
    /// <summary>
    /// Result returning T_F_Data entries at tag 3 like the request, with a bool Success in place of
    /// a Version.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class T_F_Result {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal T_F_Data[] TFDatas { get; set; }
    }
    /// <summary>
    /// Each entry has its own short Version at tag 1 beside a separate string VersionTransfer.
    /// Direction is a free string that nothing here checks, and FileBytes travels as one
    /// length-delimited field, so the whole file is held in memory on both ends.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class T_F_Data {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal string VersionTransfer { get; set; }
        [ProtoMember(3)]
        internal string Direction { get; set; }
        [ProtoMember(4)]
        internal string Filename { get; set; }
        [ProtoMember(5)]
        internal string FolderPath { get; set; }
        [ProtoMember(6)]
        internal byte[] FileBytes { get; set; }
    }
    /// <summary>
    /// CSV request with a flat string array plus SubStrings, whose rows are wrapped in
    /// Array_of_Strings the same way Array_of_FENREVEL_Values wraps value rows.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class CSV_Import_With_SubArrays {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string[] CSVStrings { get; set; }
        [ProtoMember(4)]
        internal Array_of_Strings[] SubStrings { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
    /// <summary>
    /// Gives one string array its own message so arrays of it can form rows; an empty StringValues
    /// reads back as null.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Array_of_Strings {
        [ProtoMember(1)]
        internal string[] StringValues { get; set; }
    }
    /// <summary>
    /// TagNames, FENREVELValues and Timestamps are meant to line up by index. Timestamps is a
    /// DateTime array here, while Write_Tag_Values_With_Event_Data sends timestamps as strings.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Write_Tag_Values_With_Timestamps {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string[] TagNames { get; set; }
        [ProtoMember(4)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        [ProtoMember(5)]
        internal DateTime[] Timestamps { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }

            }

        }
    }
    /// <summary>
    /// Holds eight arrays after Version and UEP, and nothing here ties their lengths together; any
    /// index match between tag names, values, timestamps and event fields is kept only by the code
    /// that fills and reads them.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Write_Tag_Values_With_Event_Data {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string[] TagNames { get; set; }
        [ProtoMember(4)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }
        /// <summary>
        /// The bool arrays keep every element, false included, so their positions survive encoding;
        /// a wholly empty array still reads back as null.
        /// </summary>
        [ProtoMember(5)]
        internal bool[] IncludeTimestamps { get; set; }
        [ProtoMember(6)]
        internal string[] Timestamps { get; set; }
        [ProtoMember(7)]
        internal bool[] IncludeEventData { get; set; }
        [ProtoMember(8)]
        internal string[] Descriptions { get; set; }
        [ProtoMember(9)]
        internal int[] Priorities { get; set; }
        [ProtoMember(10)]
        internal string[] Groups { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        /// <summary>
        /// Same read-through to UEP as the other classes; creating UEP here does not affect any of
        /// the data arrays.
        /// </summary>
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }


    /// <summary>
    /// Generic request with a credential and one string payload at tag 3; this class gives no
    /// meaning to the string.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Ver_User_Pass_String {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string StringValue { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }

    /// <summary>
    /// Extends Ver_User_Pass_String with a second string at tag 4; tags 1-3 match, so both classes
    /// read the shared fields the same way.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Ver_User_Pass_String_String {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string StringValue1 { get; set; }

        [ProtoMember(4)]
        internal string StringValue2 { get; set; }

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }

            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
    /// <summary>
    /// Request with no credential: tag names and a double HistoryTimeFrame, whose unit is not fixed
    /// here.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class Get_History_Sample_Rate {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal string[] HistoryTags { get; set; }
        [ProtoMember(3)]
        internal double HistoryTimeFrame { get; set; }
    }

    /// <summary>
    /// History request: HistoryTags and FullTagPaths are separate string arrays and StatProcessing
    /// holds int codes; no check ties their lengths together.
    /// </summary>
    [Serializable]
    [ProtoContract]
    class History_Chart_Data_With_Custom_Fields {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }
        [ProtoMember(4)]
        internal string[] HistoryTags { get; set; }
        [ProtoMember(5)]
        internal string[] FullTagPaths { get; set; }
        [ProtoMember(6)]
        internal int[] StatProcessing { get; set; }
        [ProtoMember(7)]
        internal string HistoryCustomQuery { get; set; }
        /// <summary>
        /// MinSampleRate and HistoryMatchingIndex are not written when 0 and read back as 0, so a 0
        /// that was sent cannot be told apart from an unset value.
        /// </summary>
        [ProtoMember(8)]
        internal double MinSampleRate { get; set; }
        [ProtoMember(9)]
        internal int HistoryMatchingIndex { get; set; }
        /// <summary>
        /// These initializers equal the CLR default. If one were changed to true, a false value
        /// would deserialize as true, because protobuf-net skips default values when writing but
        /// runs initializers when creating the object.
        /// </summary>
        [ProtoMember(10)]
        internal bool ReturnFullHistory { get; set; } = false;
        [ProtoMember(11)]
        internal bool XAxis_DateAndTimeAsLocal { get; set; } = false;

        internal string UserName {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.UserName;
                }
            }
            set {
                if (UEP == null) {
                    UEP = new U_EP(value, "");
                } else {
                    UEP.UserName = value;
                }
            }
        }
        internal string EncryptedPassword {
            get {
                if (UEP == null) {
                    return "";
                } else {
                    return UEP.EncryptedPassword;
                }
            }
            // Last copy of the EncryptedPassword wrapper; like the others, it creates UEP with an
            // empty first argument when none exists.
            set {
                if (UEP == null) {
                    UEP = new U_EP("", value);
                } else {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
    #endregion
}
