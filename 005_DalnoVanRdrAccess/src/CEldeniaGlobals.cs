/*
 * Static settings shared by the whole process; ELDENIA_ID.SetID reads allowHexID and allowZeroID
 * on each call, so a change affects every later id.
 */
namespace DalnoVan.RdrAccess
{
	public struct CEldeniaGlobals
	{
		public static uint verifications = uint.MaxValue - 1;
		public static uint fkVerifications = uint.MaxValue;
		public static int exceptions = 0;
		public static int allowHexID = 1;
		public static int allowZeroID = 1;
		public static int useHRBaudRates = 0;
		public static int handleGarbage = 1;
		public static int modemAutoStart = 1;
		public static uint maxGarbageTime = 5000u;
	}
}
