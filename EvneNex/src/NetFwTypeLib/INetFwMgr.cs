/*
 * Declares a COM-imported interface whose one read-only property returns the local policy,
 * marshaled as a COM interface pointer.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace NetFwTypeLib
{
	[Guid("f7898af5-cac4-4632-a2ec-da06e5111af2")]
	[ComImport]
	public interface INetFwMgr
	{
		[DispId(1)]
		INetFwPolicy LocalPolicy
		{
			[DispId(1)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

	}
}
