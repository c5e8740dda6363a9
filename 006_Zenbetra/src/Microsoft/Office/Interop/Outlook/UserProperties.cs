/*
 * Embedded COM interfaces for reading or writing an Outlook custom property's value and for
 * counting an Outlook property collection.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Outlook;

namespace Microsoft.Office.Interop.Outlook
{
	[ComImport]
	[Guid("00063042-0000-0000-C000-000000000046")]
	[TypeIdentifier]
	[DefaultMember("Value")]
	public interface UserProperty
	{
		/// <summary>
		/// Dispatch ID 0 is the COM default member, which matches DefaultMember, so late-bound
		/// callers can reach Value through the object itself.
		/// </summary>
		[DispId(0)]
		object Value
		{
			[DispId(0)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.Struct)]
			get;
			[DispId(0)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Struct)]
			set;
		}
	}
	[ComImport]
	[Guid("0006303D-0000-0000-C000-000000000046")]
	[DefaultMember("Item")]
	[TypeIdentifier]
	public interface UserProperties : IEnumerable
	{
		[DispId(80)]
		int Count
		{
			[DispId(80)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}
	}
}
