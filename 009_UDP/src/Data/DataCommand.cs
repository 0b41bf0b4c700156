/*
 * Packet command codes, stored as each chunk's first byte.
 */
namespace UDP.Data
{
    public enum DataCommand : byte
    {
        LogIn=0,
        LogOut=1,
        Ping=2,
        Chat=3,
        Message=4,
        NameList=5,
        NameRequest=6,

        
    }
}
