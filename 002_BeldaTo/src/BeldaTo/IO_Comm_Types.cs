/*
 * Defines protobuf-net data contracts whose only behaviour is a pair of property wrappers: each
 * class maps its properties to fixed field numbers, and both ends must agree on those numbers, not
 * on property names or declaration order. Many contracts carry a Version, a UEP object and query
 * fields, and expose UserName and EncryptedPassword as unserialized pass-throughs that build UEP
 * on the first write. Others pair a Success flag and an ErrorString with payload arrays. No state
 * is shared between instances, and the two wrappers need no call order: whichever is set first
 * creates UEP, and the second updates it.
 */
using System;
using ProtoBuf;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using Newtonsoft.Json.Linq;

/*****
 * 
 * Purpose: holds more generic ProtoBuf structures that are used throughout the SERVER and client.
 * 
 * ***/


namespace BeldaTo
{
    /// <summary>
    /// Column-wise layout: each property is spread over up to ten arrays that a reader matches by
    /// index. Neither protobuf nor this class checks that the arrays have equal lengths.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class UDI_Properties
    {
        /// <summary>
        /// Field numbers 1 to 10 are what goes on the wire. Renaming a property changes nothing
        /// there, but renumbering or reusing a number stops the class from decoding bytes written
        /// with the old numbers.
        /// </summary>
        [ProtoMember(1)]
        internal string[] Names { get; set; }
        /// <summary>
        /// Protobuf writes an empty repeated field as no bytes at all, so a receiver cannot tell an
        /// empty array from a null one. The same holds for every array in this file.
        /// </summary>
        [ProtoMember(2)]
        
        internal bool[] IsEnum { get; set; }

        [ProtoMember(3)]
        
        internal string[] Descriptions { get; set; }

        [ProtoMember(4)]
        
        internal string[] Help { get; set; }

        /// <summary>
        /// FENREVELValues here and RawFENREVELValues at tag 10 are two independent arrays of the
        /// same element type. No code in this class relates one to the other.
        /// </summary>
        [ProtoMember(5)]
        
        internal FENREVEL_Value[] FENREVELValues { get; set; }

        [ProtoMember(6)]
        
        internal string[] PropertyTypes { get; set; }

        [ProtoMember(7)]
        
        internal string[] Units { get; set; }

        /// <summary>
        /// Protobuf writes a plain int as a varint. A negative entry therefore takes ten bytes on
        /// the wire, while small positive codes take one.
        /// </summary>
        [ProtoMember(8)]
        
        internal int[] InputTypes { get; set; }

        [ProtoMember(9)]
        
        internal string[] Bindings { get; set; }

        [ProtoMember(10)]
        
        internal FENREVEL_Value[] RawFENREVELValues { get; set; }
    }

    /// <summary>
    /// Single-entry counterpart of UDI_Properties: one scalar per field instead of one array per
    /// field, so the index-alignment question does not arise here.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class UDI_Property
    {
        [ProtoMember(1)]
        
        internal string Name { get; set; }

        [ProtoMember(2)]
        
        internal string Description { get; set; }

        [ProtoMember(3)]
        
        internal string Help { get; set; }

        [ProtoMember(4)]
        
        internal string PropertyType { get; set; }

        [ProtoMember(5)]
        
        internal FENREVEL_Value FENREVELValue { get; set; }

        [ProtoMember(6)]
        
        internal int InputType { get; set; }

        [ProtoMember(7)]
        
        internal string Binding { get; set; }
        /// <summary>
        /// Units has tag 8 here but tag 7 in UDI_Properties, and the other tags also differ between
        /// the two classes. Converting from one to the other has to go by property, not by field
        /// number.
        /// </summary>
        [ProtoMember(8)]

        internal string Units { get; set; }
    }

    [ProtoContract]
    [Serializable()]
    class Array_of_UDI_Property   //12.23.19 needed class because ProtoBuffer would not allow you to have array of arrays so had to create the array of UDI_Property class to attach to the TagGroup
    {
        /// <summary>
        /// Example: two tags with three and five properties become two wrappers, whose Properties
        /// arrays have lengths 3 and 5.
        /// </summary>
        [ProtoMember(1)]
        
        internal UDI_Property[] Properties { get; set; }

    }

    /// <summary>
    /// Three independent arrays. Nothing here makes TagNames, FENREVELValues and
    /// ArrayOfUDIProperties the same length or index-aligned; any pairing is done by the code that
    /// fills or reads them.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class UDI_WriteValues
    {

        [ProtoMember(1)]
        
        internal string[] TagNames { get; set; }

        [ProtoMember(2)]
        
        internal FENREVEL_Value[] FENREVELValues { get; set; }

        /// <summary>
        /// Each element holds its own array of properties, which gives the jagged shape that a bare
        /// UDI_Property[][] could not carry.
        /// </summary>
        [ProtoMember(3)]
        
        internal Array_of_UDI_Property[] ArrayOfUDIProperties { get; set; }
    }


    /// <summary>
    /// Two parallel arrays, Names and FENREVELValues, with no length check between them.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Names_FENREVELValues
    {
        [ProtoMember(1)]
        
        internal string[] Names { get; set; }

        [ProtoMember(2)]
        
        internal FENREVEL_Value[] FENREVELValues { get; set; }
    }

    /// <summary>
    /// Same two arrays as Names_FENREVELValues with a single Name put in front at tag 1, which
    /// moves Names and FENREVELValues to tags 2 and 3. Bytes written by one of the two types
    /// therefore do not decode as the other.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Name_Names_FENREVELValues
    {
        [ProtoMember(1)]
        
        internal string Name { get; set; }

        [ProtoMember(2)]
        
        internal string[] Names { get; set; }

        [ProtoMember(3)]
        
        internal FENREVEL_Value[] FENREVELValues { get; set; }
    }

    [ProtoContract]
    [Serializable()]
    class Get_All_Data_For_A_Tag_Result    //5.15.23 when you are called with just a single tag name this returns the needed properties
    {
       
        /// <summary>
        /// Success is a plain bool. If a sender never sets it, the receiver reads false, the same
        /// as an explicit failure.
        /// </summary>
        [ProtoMember(1)]
        internal bool Success { get; set; }

        /// <summary>
        /// ErrorString and Success are separate fields; nothing in this class ties a false Success
        /// to a non-empty ErrorString.
        /// </summary>
        [ProtoMember(2)]
        
        internal string ErrorString { get; set; }

        /// <summary>
        /// One payload array beside three string arrays. The class does not relate their lengths or
        /// order to each other.
        /// </summary>
        [ProtoMember(3)]
        
        internal FENREVEL_Property[] FENREVELProperties { get; set; }

        [ProtoMember(4)]
        
        internal string[] AlarmGroups { get; set; }

        [ProtoMember(5)]
        
        internal string[] DriverNames { get; set; }

        [ProtoMember(6)]
        
        internal string[] DriverTypes { get; set; }

        /// <summary>
        /// A plain Int32 carried as a varint. This class only stores the count and never changes
        /// it.
        /// </summary>
        [ProtoMember(7)]
        
        internal int UDITagConfigChangeCount { get; set; }
    }

    /// <summary>
    /// Name at tag 1 plus parallel ItemNames and FENREVELValues arrays, with an Adding flag at tag
    /// 4.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Config_SetProperties
    {
        [ProtoMember(1)]
        
        internal string Name { get; set; }

        [ProtoMember(2)]
        
        internal string[] ItemNames { get; set; }

        [ProtoMember(3)]
        
        internal FENREVEL_Value[] FENREVELValues { get; set; }

        /// <summary>
        /// A non-nullable bool: leaving Adding unset and setting it to false give the receiver the
        /// same value.
        /// </summary>
        [ProtoMember(4)]
        
        internal bool Adding { get; set; }
    }


    /*****
     * Purpose: to export just a given CSV DB from x database
     * 
     * 
     * ****/
    [ProtoContract]
    [Serializable()]
    class CSV_DB_With_Fields
    {
        /// <summary>
        /// Version is not read or checked anywhere in this class; any meaning it has is up to the
        /// code that reads it.
        /// </summary>
        [ProtoMember(1)]
        internal short Version { get; set; }
        /// <summary>
        /// UEP is the only serialized carrier of the credentials. The UserName and
        /// EncryptedPassword wrappers below have no ProtoMember attribute and no backing field, so
        /// they add nothing to the wire format.
        /// </summary>
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        
        internal string[] CSVDBStrings { get; set; }
        [ProtoMember(4)]
        
        internal CSV_DB_Fields[] CSVDBFields { get; set; }

        /// <summary>
        /// Reads through UEP. When UEP is null the getter returns "", so that branch never yields
        /// null, but UEP.UserName itself can still be null.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                // Creates UEP on demand with an empty password so the user name reaches the wire.
                // For example, UserName = "op1" on a new object builds a U_EP from ("op1", "").
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    // Writes into the existing UEP object instead of replacing it. Any other
                    // message holding the same UEP reference sees the new value too.
                    UEP.UserName = value;
                }
            }
        }

        /// <summary>
        /// Same pattern as UserName, applied to the second U_EP constructor argument.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                // Example: setting EncryptedPassword = "p" and then UserName = "op1" first builds
                // U_EP("", "p") and then sets its UserName. Both values end up in one object, the
                // same result as setting them in the opposite order.
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Tags 3 and 4 have the same types as in CSV_DB_With_Fields, but tags 1 and 2 hold Success and
    /// ErrorString here, where that class holds Version and UEP. The two classes are not
    /// interchangeable on the wire.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class CSV_DB_With_Fields_Export
    {
        [ProtoMember(1)]
        
        internal bool Success { get; set; }

        [ProtoMember(2)]
        
        internal string ErrorString { get; set; }

        [ProtoMember(3)]
        
        internal string[] CSVDBStrings { get; set; }

        [ProtoMember(4)]
        
        internal CSV_DB_Fields[] CSVDBFields { get; set; }
    }

    /// <summary>
    /// One database name at tag 1 with its CSV lines at tag 2. An empty CSVStrings arrives in the
    /// same state as a missing one.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class CSV_DB_Fields
    {
        [ProtoMember(1)]
        internal string DBName { get; set; }
        [ProtoMember(2)]
        internal string[] CSVStrings { get; set; }
    }

    /// <summary>
    /// Five serialized fields: Version and UEP at tags 1 and 2, then a hosting flag and two name
    /// strings. The credential wrappers follow the same on-demand UEP pattern.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Remote_SCADA_Host_Server
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        /// <summary>
        /// Non-nullable bool, so an unset EnableHosting reads as false on the receiving side.
        /// </summary>
        [ProtoMember(3)]
        internal bool EnableHosting { get; set; }
        [ProtoMember(4)]
        internal string ServerNodeName { get; set; }
        [ProtoMember(5)]
        internal string RemoteSCADAHostingName { get; set; }
        /// <summary>
        /// Returns "" when no UEP is attached; otherwise passes UEP.UserName through unchanged.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // First write creates UEP with an empty password; a later EncryptedPassword
                    // write fills it in place.
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // First write creates UEP with an empty user name; a later UserName write
                    // updates the same object.
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Tags 1 to 5 have the types short, U_EP, string, string, bool, the same shape as
    /// Get_Tag_Names. Bytes written by either class decode as the other.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_Group_Names
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string ReferenceGroup { get; set; }
        [ProtoMember(4)]
        internal string BrowseType { get; set; }
        /// <summary>
        /// Carried beside ReferenceGroup and BrowseType. This class does not decide which of them a
        /// receiver uses first.
        /// </summary>
        [ProtoMember(5)]
        internal bool GetAllGroupNames { get; set; }

        /// <summary>
        /// Same wrapper as in the other contracts: no wire field of its own, with reads and writes
        /// going to UEP.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                } else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                } else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                } else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                } else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Version and UEP at tags 1 and 2, then Name, an int ConvertPropertiesVersion and a ReturnAll
    /// flag.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_Properties
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string Name { get; set; }
        /// <summary>
        /// An int kept apart from the short Version at tag 1. The two are separate fields and not
        /// checked against each other.
        /// </summary>
        [ProtoMember(4)]
        internal int ConvertPropertiesVersion { get; set; }
        [ProtoMember(5)]
        internal bool ReturnAll { get; set; }

        /// <summary>
        /// Wrapper over UEP that returns "" while UEP is null.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // Creates UEP on the first credential write so the value is serialized.
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Reply for Get_Properties; Names and FENREVELValues are separate repeated fields and nothing
    /// here ties their lengths together.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_Properties_Result  //UDI_Classes.vb  11.23.21
    {
        /// <summary>
        /// Success and ErrorString are independent. A receiver cannot assume that ErrorString is
        /// empty when Success is true.
        /// </summary>
        [ProtoMember(1)]
        
        internal bool Success { get; set; }

        [ProtoMember(2)]
        
        internal string ErrorString { get; set; }

        [ProtoMember(3)]
        
        internal string[] Names { get; set; }

        [ProtoMember(4)]
        
        internal FENREVEL_Value[] FENREVELValues { get; set; }
    }


    /// <summary>
    /// Tags 3 and 4 hold the new group's Name and its ReferenceGroup.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Add_Tag_Group  //TagIP_Database.vb  9.30.21
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string Name { get; set; }
        /// <summary>
        /// ReferenceGroup has tag 4 here but tag 5 in Rename_Tag_Group, because OldGroupName and
        /// NewGroupName take tags 3 and 4 there.
        /// </summary>
        [ProtoMember(4)]
        internal string ReferenceGroup { get; set; }

        /// <summary>
        /// Wrapper over UEP: returns "" when UEP is absent and never adds a wire field.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // Same on-demand creation as in the other contracts; the user-name slot starts
                    // as "".
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Old and new names are separate strings. This class does not compare them or reject equal or
    /// empty values.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Rename_Tag_Group  //TagIP_Database.vb  9.30.21
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string OldGroupName { get; set; }
        [ProtoMember(4)]
        internal string NewGroupName { get; set; }
        [ProtoMember(5)]
        internal string ReferenceGroup { get; set; }

        /// <summary>
        /// Reads UEP.UserName, or "" while UEP is null.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // A user name written before any password creates UEP here.
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Same field types and tags as Get_Group_Names, so the two classes differ only in name and in
    /// the meaning of the bool at tag 5.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_Tag_Names  //2.9.22 IO_Server_Mod.vb
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string ReferenceGroup { get; set; }
        [ProtoMember(4)]
        internal string BrowseType { get; set; }
        [ProtoMember(5)]
        internal bool GetAllTagNames { get; set; }

        /// <summary>
        /// Wrapper over UEP following the same null-to-empty rule.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Tags 1 to 5 repeat Get_Tag_Names exactly. ClientID, ShowValues and ShowTimestamps follow at
    /// tags 6 to 8, so a Get_Tag_Names message decodes as this type with those three left at their
    /// defaults.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_TagNVQTs  //9.26.22  Added for IO_driver polling of Server tags
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string ReferenceGroup { get; set; }
        [ProtoMember(4)]
        internal string BrowseType { get; set; }
        [ProtoMember(5)]
        internal bool GetAllTagNames { get; set; }
        [ProtoMember(6)]
        internal string ClientID { get; set; }
        /// <summary>
        /// Both Show flags are plain bools that default to false when a sender omits them.
        /// </summary>
        [ProtoMember(7)]
        internal bool ShowValues { get; set; }
        [ProtoMember(8)]
        internal bool ShowTimestamps { get; set; }

        /// <summary>
        /// Wrapper over UEP; it is not serialized itself.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// The same first six tags as Get_TagNVQTs, without the two Show flags. A Get_TagNVQTs message
    /// decodes as this type, and its tags 7 and 8 are skipped as unknown fields.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_TagNQs  //9.26.22  Added for IO_driver polling of Server tags
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string ReferenceGroup { get; set; }
        [ProtoMember(4)]
        internal string BrowseType { get; set; }
        [ProtoMember(5)]
        internal bool GetAllTagNames { get; set; }
        [ProtoMember(6)]
        internal string ClientID { get; set; }

        /// <summary>
        /// Reads UEP.UserName, or "" while UEP is null.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Carries no UEP and has no credential wrappers, only Version, ClientID and two flags.
    /// ClientID has tag 2 here but tag 6 in Get_TagNVQTs, so the two classes do not share a layout.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Refresh_TagNVQTs  //9.26.22
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal string ClientID { get; set; }
        [ProtoMember(3)]
        internal bool ShowValues { get; set; }
        [ProtoMember(4)]
        internal bool ShowTimestamps { get; set; }

    }

    /// <summary>
    /// Success and ErrorString at tags 1 and 2, with TagNVQT entries at tag 3.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_TagNVQTsResult //9.26.22
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        /// <summary>
        /// An empty TagNVQTs array and a missing one reach the receiver in the same state.
        /// </summary>
        [ProtoMember(3)]
        internal TagNVQT[] TagNVQTs { get; set; }
    }

    [ProtoContract]
    [Serializable()]
    class Get_TagNQsResult //11.14.22
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal TagNQ[] TagNQs { get; set; }
    }

    /// <summary>
    /// Quality is a single bool, so there are only two quality states, and an unset field reads as
    /// false.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class TagNVQT //9.26.22
    {
        [ProtoMember(1)]
        internal string FullName { get; set; }
        [ProtoMember(2)]
        internal string ShortName { get; set; }
        [ProtoMember(3)]
        internal bool Quality { get; set; }
        /// <summary>
        /// Value and Timestamp start as "". Protobuf-net runs the constructor before reading fields
        /// and writes no field for a null string, so a null sent for either one arrives as "".
        /// </summary>
        [ProtoMember(4)]
        internal string Value { get; set; } = "";
        [ProtoMember(5)]
        internal string Timestamp { get; set; } = "";
    }

    /// <summary>
    /// Public, unlike the internal contracts around it. Its first three tags match TagNVQT, so a
    /// TagNVQT message decodes as a TagNQ and its Value and Timestamp fields are skipped.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    public class TagNQ //9.26.22
    {
        [ProtoMember(1)]
        public string FullName { get; set; }
        [ProtoMember(2)]
        public string ShortName { get; set; }
        [ProtoMember(3)]
        public bool Quality { get; set; }

    }

    /// <summary>
    /// Success and ErrorString at tags 1 and 2, with GroupNQ entries at tag 3.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_GroupNQsResult //11.14.22
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal GroupNQ[] GroupNQs { get; set; }
    }

    /// <summary>
    /// The first three tags match TagNQ, and NumberOfBadTags is added at tag 4.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    public class GroupNQ //11.14.22
    {
        [ProtoMember(1)]
        public string FullName { get; set; }
        [ProtoMember(2)]
        public string ShortName { get; set; }
        [ProtoMember(3)]
        public bool Quality { get; set; }
        /// <summary>
        /// Stored as a count with no link to any other field; the class does not derive it from tag
        /// data itself.
        /// </summary>
        [ProtoMember(4)]
        public int NumberOfBadTags { get; set; }

    }


    /// <summary>
    /// BrowseType has tag 6 here, after GetAllTagNames and DirectCall, while Get_Tag_Names puts
    /// BrowseType at tag 4. The two layouts are not interchangeable despite their similar fields.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Get_Tags_And_Properties  //10.9.19
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }//10.1.20
        [ProtoMember(3)]
        internal string ReferenceGroup { get; set; }  
        [ProtoMember(4)]
        internal bool GetAllTagNames { get; set; }

        /// <summary>
        /// Plain bool, false when unset. This class only carries it.
        /// </summary>
        [ProtoMember(5)]
        internal bool DirectCall { get; set; }

        [ProtoMember(6)]
        internal string BrowseType { get; set; }

        /// <summary>
        /// Wrapper over UEP: reads give "" without a UEP, and writes create or update it.
        /// </summary>
        internal string UserName
        {
            get {
                if (UEP == null)
                {
                    return "";
                } else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                } else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                } else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // First password write creates UEP with an empty user name.
                    UEP = new U_EP("", value);
                } else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }


    /// <summary>
    /// NodeName, SendAppGUID and an int SpecVersion follow Version and UEP at tags 3 to 5.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_List_Of_OPCServers_3
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string NodeName { get; set; }
        /// <summary>
        /// Declared as a string, so no GUID format is checked when it is set or decoded.
        /// </summary>
        [ProtoMember(4)]
        internal string SendAppGUID { get; set; }
        [ProtoMember(5)]
        internal int SpecVersion { get; set; }

        /// <summary>
        /// Reads UEP.UserName, or "" while UEP is null.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Tags 1 to 4 match Get_List_Of_OPCServers_3. ServerName and ReferencePath follow at tags 5
    /// and 6, where that class has an int SpecVersion at tag 5.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_OPCBranches_4
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string NodeName { get; set; }
        [ProtoMember(4)]
        internal string SendAppGUID { get; set; }
        [ProtoMember(5)]
        internal string ServerName { get; set; }
        [ProtoMember(6)]
        internal string ReferencePath { get; set; }

        /// <summary>
        /// Wrapper over UEP with the same null-to-empty read and on-demand creation on write.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Adds FullItemPath and a bool array to the node, GUID and server fields at tags 3 to 5.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class Get_Property_Items
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string NodeName { get; set; }
        [ProtoMember(4)]
        internal string SendAppGUID { get; set; }
        [ProtoMember(5)]
        internal string ServerName { get; set; }
        [ProtoMember(6)]
        internal string FullItemPath { get; set; }
        /// <summary>
        /// A repeated bool of any length. This class fixes neither the length nor what each index
        /// selects, and an empty array arrives the same as a missing one.
        /// </summary>
        [ProtoMember(7)]
        internal bool[] PropertiesToReturn { get; set; }
        /// <summary>
        /// Wrapper over UEP; it has no ProtoMember attribute, so it is not written itself.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }

    /// <summary>
    /// Carries two separate credential sets: UEP at tag 2, reached through the UserName and
    /// EncryptedPassword wrappers, and OPCUAUsername and OPCUAPassword at tags 10 and 11, which are
    /// serialized directly and never touched by the wrappers.
    /// </summary>
    [ProtoContract]
    [Serializable()]
    class OPC_UA_Browse
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string ServerURL { get; set; }
        [ProtoMember(4)]
        internal string EndPoint { get; set; }
        /// <summary>
        /// UseSecurtiy, UseUsername, GetAllItems and AllowInvalidCertificate are separate bools,
        /// each false when unset. The class stores them independently of the string fields they sit
        /// next to.
        /// </summary>
        [ProtoMember(5)]
        internal bool UseSecurtiy { get; set; }
        [ProtoMember(6)]
        internal string DomainNameSecurityOverride { get; set; }
        [ProtoMember(7)]
        internal string StartingNodeID { get; set; }
        [ProtoMember(8)]
        internal bool GetOnlyVariables { get; set; }
        /// <summary>
        /// UseUsername is stored independently of OPCUAUsername and OPCUAPassword. The strings are
        /// sent whatever this flag holds.
        /// </summary>
        [ProtoMember(9)]
        internal bool UseUsername { get; set; }
        [ProtoMember(10)]
        internal string OPCUAUsername { get; set; }
        [ProtoMember(11)]
        internal string OPCUAPassword { get; set; }
        [ProtoMember(12)]
        internal bool GetAllItems { get; set; }
        [ProtoMember(13)]
        internal bool AllowInvalidCertificate { get; set; }

        /// <summary>
        /// Reads go to UEP, not to OPCUAUsername; the two user names are distinct fields.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.UserName;
                }
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                {
                    return "";
                }
                else
                {
                    return UEP.EncryptedPassword;
                }
            }
            set
            {
                if (UEP == null)
                {
                    // First password write creates UEP with an empty user name; it does not touch
                    // OPCUAPassword.
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;

                }
            }
        }
    }
}
