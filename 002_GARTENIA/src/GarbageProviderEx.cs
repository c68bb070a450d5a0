/*
 * Unlocks the base licence provider with the serial number of the volume that holds the Windows
 * system directory, which it finds through a WMI disk query at construction. TestCardReaderLicence
 * then asks the shared Program.goGarbagePrivderEx instance to create a licence object for each
 * module code in a fixed order, writing into Program.goGarbageV, and reports the first code that
 * succeeds. ViewLicenceInfo starts an external program, whose path is read from the registry, to
 * show licence details for one module.
 */
using System;
using GARTENIA;
using GARTENIA.Tacho;
using GARTENIA.Interop.Wrapper.GarbageHandler;
using System.IO;
using System.Diagnostics;
using System.Security.Principal;
using System.Management;
using System.Windows.Forms;


public class GarbageProviderEx : GarbageProvider
{
	/// <summary>
	/// Each non-zero value is a module number passed to CreateGarbage; ptNothing (0) means no
	/// module was accepted.
	/// </summary>
	public enum enuProgType
	{
		ptNothing			= 000000,
		ptCartReader		= 501200,
		ptTransport			= 503100,
		ptTransport1		= 503200,
		ptTransport2		= 503300,
		ptView				= 501400,
		ptView1				= 501500,
		ptView2				= 501600,
		ptTachoScan			= 501100,
		ptTachoStationNGO_m = 510200,
		ptTachoStationNGO_o = 510300,
		ptTachoStationNG_m	= 510400,
		ptTachoStationNG_o	= 510500,
	}

	public GarbageProviderEx()
	{
		string systemPath = Environment.SystemDirectory;

		// Casting DriveType.Fixed to int gives the numeric code WMI uses for fixed disks, so only
		// local hard-disk volumes are listed.
		string queryString = "SELECT Name, VolumeSerialNumber FROM Win32_LogicalDisk WHERE DriveType=" +
		   ((int)System.IO.DriveType.Fixed);

		WqlObjectQuery diskQuery = new WqlObjectQuery(queryString);

		ManagementObjectSearcher diskSearcher = new
		   ManagementObjectSearcher(diskQuery);

		string DriveLetter;
		foreach (ManagementObject disk in diskSearcher.Get())
		{
			DriveLetter = disk["Name"].ToString();
			// A drive Name such as "C:" has length 2, so it is compared case-insensitively with
			// the first two characters of a path such as "C:\Windows".
			if (string.Compare(DriveLetter, systemPath.Substring(0, DriveLetter.Length), true) == 0)
			{
				// Only the first matching volume is used; if no volume matches, UnLock is never
				// called.
				base.UnLock(disk["VolumeSerialNumber"].ToString());
				break;
			}
		}
	}

	public enuProgType TestCardReaderLicence(ref string sMeldung)
	{
		enuProgType oProgType = enuProgType.ptNothing;
		GarbageError err;

		// Modules are probed in this order: card reader, tacho scan, the four station variants,
		// then the three transport and three view codes. The first ErrorNoError wins, so this
		// order decides the result when several modules are licensed.
		try
		{
			err = GarbageError.ErrorUnknownError;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptCartReader, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptCartReader;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTachoScan, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTachoScan;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTachoStationNGO_m, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTachoStationNGO_m;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTachoStationNGO_o, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTachoStationNGO_o;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTachoStationNG_m, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTachoStationNG_m;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTachoStationNG_o, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTachoStationNG_o;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTransport, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTransport;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTransport1, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTransport1;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptTransport2, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptTransport2;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptView, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptView;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptView1, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptView1;

			err = Program.goGarbagePrivderEx.CreateGarbage((int)enuProgType.ptView2, ref Program.goGarbageV);
			if (err == GarbageError.ErrorNoError) return enuProgType.ptView2;

		}
		catch (Exception exp)
		{
			// An exception from any probe ends probing, and the method falls through to return
			// ptNothing.
			string hp = exp.Message;
		}

		return oProgType;
	}

	public enuProgType TestGarbageViewLicence(enuProgType oProgTypeView)
	{
		GarbageError err;
		err = GarbageError.ErrorUnknownError;

		if (err == GarbageError.ErrorNoError) return oProgTypeView; return enuProgType.ptNothing;
	}

	public void ViewLicenceInfo(int iModulNr)
	{
		// The registry value holds the path of the program to run. For module 501200 the arguments
		// are "Title:GARTENIA-CardReader LicenceList:501200".
		string sLicenceInfo = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\GARTENIA\DKLicence", "DKLicenceInfo", "").ToString();
		string sArgument = "Title:GARTENIA-CardReader";
        string sModul = iModulNr.ToString();
        sArgument = sArgument + " LicenceList:" + sModul;
		ProcessStartInfo info = new ProcessStartInfo(sLicenceInfo, sArgument);
		// With shell execute off, the path must name an executable file, and no window is created
		// for it.
		info.UseShellExecute = false;
		info.CreateNoWindow = true;
		Process process = new Process();
		process.StartInfo = info;
		process.Start();
		// The calling thread blocks until the started program exits.
		process.WaitForExit();
	}
}
