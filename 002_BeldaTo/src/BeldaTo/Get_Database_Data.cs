/*
 * Protobuf request describing a database read: provider, server, database, table or view, login
 * fields, field names and types, a custom history query and a date-time field name. Credentials
 * travel inside UEP; UserName and EncryptedPassword carry no ProtoMember attribute and only read
 * or write UEP. The ProtoMember numbers identify fields on the wire, so changing them breaks
 * compatibility with data written earlier.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Database_Data
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }
        [ProtoMember(4)]
        internal string DBProvider { get; set; }
        [ProtoMember(5)]
        internal string DBServer { get; set; }
        [ProtoMember(6)]
        internal string Database { get; set; }
        [ProtoMember(7)]
        internal string TableOrView { get; set; }
        [ProtoMember(8)]
        internal bool MSSQLWindowsAuthentication { get; set; }
        [ProtoMember(9)]
        internal string DBUser { get; set; }
        [ProtoMember(10)]
        internal string DBPassword { get; set; }
        [ProtoMember(11)]
        internal string[] FieldNames { get; set; }
        [ProtoMember(12)]
        internal string HistoryCustomQuery { get; set; }
        [ProtoMember(13)]
        internal string DateTimeFieldName { get; set; }
        [ProtoMember(14)]
        internal string[] FieldDataTypes { get; set; }
        /// <summary>
        /// Reads give "" while UEP is null. The first write creates U_EP(value, ""), and later
        /// writes change only the user name on the existing object.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (this.UEP == null)
                {
                    return "";
                }
                return this.UEP.UserName;
            }
            set
            {
                if (this.UEP == null)
                {
                    this.UEP = new U_EP(value, "");
                }
                else
                {
                    this.UEP.UserName = value;
                }
            }
        }
        /// <summary>
        /// Setting this before UserName creates U_EP("", value); a later UserName write then fills
        /// in the name without losing this password.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (this.UEP == null)
                {
                    return "";
                }
                return this.UEP.EncryptedPassword;
            }
            set
            {
                if (this.UEP == null)
                {
                    this.UEP = new U_EP("", value);
                }
                else
                {
                    this.UEP.EncryptedPassword = value;
                }
            }
        }
    }
}
