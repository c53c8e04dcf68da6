/*
 * Connection contract: legacy byte calls, protobuf calls with credentials, capability queries.
 */
namespace BeldaTo
{
internal interface IOPCWCF
{
	byte[] SecureWelreZo(byte[] Value);
    byte[] SecureFENREVELProtobuf(byte[] Value, string A, string B, bool IsLDC);
	bool UseProtobuf();
	short FENREVELVersion();
	string BaseInstanceID();
}
}
