/*
 * Disables or enables the first present network-class device through the Windows SetupAPI. Each
 * public method opens a device information set for the class in GUID_DEVCLASS_NET, passes it to
 * StateChange with index 0 and the wanted state, then destroys the set. StateChange finds the
 * device at that index, stores property-change parameters for it and asks the class installer to
 * apply them. Any failed step returns false.
 */
using System;
using System.Runtime.InteropServices;

namespace Refresh
{
	public class modRefresh
	{
		/// <summary>
		/// Class filter given to SetupDiGetClassDevs by both public methods.
		/// </summary>
		public Guid GUID_DEVCLASS_NET;

		public const int DIGCF_PRESENT = 2;
		public const int DIF_PROPERTYCHANGE = 18;
		public const int DICS_FLAG_GLOBAL = 1;
		public const int INVALID_HANDLE_VALUE = -1;
		public const int DICS_ENABLE = 1;
		public const int DICS_DISABLE = 2;

		/// <summary>
		/// Header comes first, then state, scope and hardware profile, the order SetupAPI reads
		/// them in.
		/// </summary>
		public struct SP_PROPCHANGE_PARAMS
		{
			public SP_CLASSINSTALL_HEADER ClassInstallHeader;
			public int StateChange;
			public int Scope;
			public int HwProfile;

			public void Init()
			{
				ClassInstallHeader = new SP_CLASSINSTALL_HEADER();
			}
		}

		public struct SP_CLASSINSTALL_HEADER
		{
			public int cbSize;
			public int InstallFunction;
		}

		public struct SP_DEVINFO_DATA
		{
			public int cbSize;
			public Guid ClassGuid;
			public int DevInst;
			public IntPtr Reserved;
		}

		[DllImport("setupapi.dll", EntryPoint = "SetupDiGetClassDevs")]
		public static extern System.IntPtr SetupDiGetClassDevs(ref System.Guid ClassGuid, System.IntPtr Enumerator, System.IntPtr hWndParent, int Flags);

		[DllImport("setupapi.dll", EntryPoint = "SetupDiEnumDeviceInfo")]
		public static extern bool SetupDiEnumDeviceInfo(System.IntPtr DeviceInfoSet, int MemberIndex, ref SP_DEVINFO_DATA DeviceInfoData);

		[DllImport("setupapi.dll", EntryPoint = "SetupDiDestroyDeviceInfoList")]
		public static extern bool SetupDiDestroyDeviceInfoList(System.IntPtr DeviceInfoSet);

		[DllImport("setupapi.dll", EntryPoint = "SetupDiSetClassInstallParams")]
		public static extern bool SetupDiSetClassInstallParams(System.IntPtr DeviceInfoSet, ref SP_DEVINFO_DATA DeviceInfoData, ref SP_CLASSINSTALL_HEADER ClassInstallParams, int ClassInstallParamsSize);

		[DllImport("setupapi.dll", EntryPoint = "SetupDiCallClassInstaller")]
		public static extern bool SetupDiCallClassInstaller(int InstallFunction, System.IntPtr DeviceInfoSet, ref SP_DEVINFO_DATA DeviceInfoData);

		private bool StateChange(int NewState, int SelectedItem, System.IntPtr hDevInfo)
		{
			SP_PROPCHANGE_PARAMS propParams;
			propParams = new SP_PROPCHANGE_PARAMS();
			propParams.Init();
			SP_DEVINFO_DATA devInfoData;
			devInfoData = new SP_DEVINFO_DATA();
			// SetupAPI checks cbSize against its own structure size, so both sizes are set before
			// any call.
			propParams.ClassInstallHeader.cbSize = Marshal.SizeOf(propParams.ClassInstallHeader);
			devInfoData.cbSize = Marshal.SizeOf(devInfoData);

			//find the node info with specified index
			if (!(SetupDiEnumDeviceInfo(hDevInfo, SelectedItem, ref devInfoData)))
			{
				// Also reached when the index is past the last device, e.g. when no device of the
				// class is present.
				return false;
			}
			// Must match the function later passed to SetupDiCallClassInstaller so the installer
			// picks up these parameters.
			propParams.ClassInstallHeader.InstallFunction = DIF_PROPERTYCHANGE;
			// Global scope applies the change to all hardware profiles, so HwProfile stays 0.
			propParams.Scope = DICS_FLAG_GLOBAL;
			propParams.StateChange = NewState;
			if (!(SetupDiSetClassInstallParams(hDevInfo, ref devInfoData, ref propParams.ClassInstallHeader, Marshal.SizeOf(propParams))))
			{
				return false;
			}


			//Call appropriate function to change the state of the device
			if (!(SetupDiCallClassInstaller(DIF_PROPERTYCHANGE, hDevInfo, ref devInfoData)))
			{
				return false;
			}
			return true;
		}

		public bool DisableNetAdapter()
		{
			IntPtr hDevInfo = SetupDiGetClassDevs(ref GUID_DEVCLASS_NET, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT);

			// Nothing was allocated on failure, so there is no list to destroy.
			if (hDevInfo == (IntPtr)INVALID_HANDLE_VALUE) return (false);
			bool retvalue = StateChange(DICS_DISABLE, 0, hDevInfo);
			// Runs whether or not StateChange succeeded, once it no longer needs the set.
			SetupDiDestroyDeviceInfoList(hDevInfo);
			return retvalue;
		}
		/// <summary>
		/// Same steps as DisableNetAdapter, with DICS_ENABLE as the new state.
		/// </summary>
		public bool EnableNetAdapter()
		{
			IntPtr hDevInfo = SetupDiGetClassDevs(ref GUID_DEVCLASS_NET, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT);

			if (hDevInfo == (IntPtr)INVALID_HANDLE_VALUE) return (false);
			bool retvalue = StateChange(DICS_ENABLE, 0, hDevInfo);
			SetupDiDestroyDeviceInfoList(hDevInfo);
			return retvalue;
		}
	}
}
