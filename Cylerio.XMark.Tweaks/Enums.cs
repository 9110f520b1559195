using System;

namespace Cylerio.XMark.Tweaks
{
	/// <summary>
	/// Drive types whose autorun is turned off: the bits of the NoDriveTypeAutoRun mask.
	/// </summary>
	[Flags]
	public enum NoDriveTypeAutoRun
	{
		Unknown = 0x01,
		NoRoot = 0x02,
		Removable = 0x04,
		HardDrives = 0x08,
		Network = 0x10,
		CDROM = 0x20,
		RAMDisk = 0x40,
		Reserved = 0x80
	}

	/// <summary>
	/// Drive letters whose autorun is turned off: the bits of the NoDriveAutoRun mask, A the lowest.
	/// </summary>
	[Flags]
	public enum NoDriveAutoRun
	{
		None = 0,
		A = 1 << 0, B = 1 << 1, C = 1 << 2, D = 1 << 3, E = 1 << 4, F = 1 << 5, G = 1 << 6,
		H = 1 << 7, I = 1 << 8, J = 1 << 9, K = 1 << 10, L = 1 << 11, M = 1 << 12, N = 1 << 13,
		O = 1 << 14, P = 1 << 15, Q = 1 << 16, R = 1 << 17, S = 1 << 18, T = 1 << 19, U = 1 << 20,
		V = 1 << 21, W = 1 << 22, X = 1 << 23, Y = 1 << 24, Z = 1 << 25
	}

	/// <summary>
	/// The RFC 1323 options of the Tcp1323Opts value.
	/// </summary>
	[Flags]
	public enum Tcp1323
	{
		Disabled = 0,
		WindowScaling = 1,
		Timestamps = 2
	}
}
