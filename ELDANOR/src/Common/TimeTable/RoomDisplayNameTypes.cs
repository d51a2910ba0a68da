/*
 * Four room label formats, from RoomNumber at 0 to RoomName_RoomNumber at 3.
 */
namespace ELDANOR.Common.TimeTable
{
    public enum RoomDisplayNameTypes
    {
        RoomNumber, 
        RoomName, 
        RoomNumber_RoomName, 
        RoomName_RoomNumber
    }
}
