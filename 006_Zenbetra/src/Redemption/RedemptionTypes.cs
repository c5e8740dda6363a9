/*
 * Embedded COM interop types for the Redemption library. They cover a session that logs on to a
 * profile and resolves folders and stores by entry ID or path, a user-property collection that
 * adds, finds and removes named properties, and a table that is sorted, filtered, read in row
 * batches or queried with SQL. The enums supply the numbers passed to or received from those
 * objects. TypeIdentifier lets the runtime treat each type as equivalent to an identically
 * identified type from another assembly, and every member forwards straight to COM with no managed
 * body.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Redemption
{
	/// <summary>
	/// These interfaces declare no InterfaceType, so they default to dual and calls go through the
	/// vtable in declaration order. Reordering, inserting or removing members changes which COM
	/// slot each call reaches.
	/// </summary>
	[ComImport]
	[Guid("E54C5168-AA8C-405F-9C14-A4037302BD9D")]
	[TypeIdentifier]
	public interface IRDOSession
	{
		[DispId(1)]
		string ProfileName
		{
			[DispId(1)]
			[return: MarshalAs(UnmanagedType.BStr)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		[DispId(3)]
		object MAPIOBJECT
		{
			[DispId(3)]
			[return: MarshalAs(UnmanagedType.IUnknown)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
			[DispId(3)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			[param: MarshalAs(UnmanagedType.IUnknown)]
			set;
		}

		/// <summary>
		/// All six arguments are optional VARIANTs. An omitted one reaches COM as Type.Missing, a
		/// missing-parameter VARIANT, while an explicit null is sent as an empty VARIANT, so the
		/// two are different calls.
		/// </summary>
		[DispId(4)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Logon([In][Optional][MarshalAs(UnmanagedType.Struct)] object ProfileName, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Password, [In][Optional][MarshalAs(UnmanagedType.Struct)] object ShowDialog, [In][Optional][MarshalAs(UnmanagedType.Struct)] object NewSession, [In][Optional][MarshalAs(UnmanagedType.Struct)] object ParentWindowHandle, [In][Optional][MarshalAs(UnmanagedType.Struct)] object NoMail);

		/// <summary>
		/// The folder entry ID is a required BSTR, while the store ID and flags are optional
		/// VARIANTs. The result comes back as a COM interface pointer typed RDOFolder.
		/// </summary>
		[DispId(10)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		RDOFolder GetFolderFromID([In][MarshalAs(UnmanagedType.BStr)] string EntryIDFolder, [In][Optional][MarshalAs(UnmanagedType.Struct)] object EntryIDStore, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Flags);

		[DispId(11)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		RDOStore GetStoreFromID([In][MarshalAs(UnmanagedType.BStr)] string EntryIDStore, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Flags);

		[DispId(18)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Logoff();

		[DispId(19)]
		RDOAccounts Accounts
		{
			[DispId(19)]
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		[DispId(1610743830)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		RDOFolder GetFolderFromPath([In][MarshalAs(UnmanagedType.BStr)] string FolderPath);
	}

	[ComImport]
	[DefaultMember("_Item")]
	[Guid("FBBFC775-7140-411D-903A-EEFBBDA3EE0F")]
	[TypeIdentifier]
	public interface IRDOUserProperties : IEnumerable
	{
		/// <summary>
		/// Type takes an rdoUserPropertyType, so its number is what COM receives; for example,
		/// olInteger passes 20. The two trailing VARIANTs may be omitted.
		/// </summary>
		[DispId(1610743809)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		RDOUserProperty Add([In][MarshalAs(UnmanagedType.BStr)] string Name, [In] rdoUserPropertyType Type, [In][Optional][MarshalAs(UnmanagedType.Struct)] object AddToFolderFields, [In][Optional][MarshalAs(UnmanagedType.Struct)] object DisplayFormat);

		[DispId(1610743810)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		RDOUserProperty Find([In][MarshalAs(UnmanagedType.BStr)] string Name, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Custom);

		[DispId(1610743811)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Remove([In][MarshalAs(UnmanagedType.BStr)] string Name);
	}

	[ComImport]
	[Guid("6CCD925E-E833-4BE3-A62E-D3C8838C5D6D")]
	[TypeIdentifier]
	public interface _IMAPITable
	{
		[DispId(2)]
		int RowCount
		{
			[DispId(2)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		[DispId(3)]
		object Columns
		{
			[DispId(3)]
			[return: MarshalAs(UnmanagedType.Struct)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
			[DispId(3)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Struct)]
			set;
		}

		[DispId(4)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void GoToFirst();

		/// <summary>
		/// Count is a plain int, and all requested rows come back boxed in one VARIANT returned as
		/// object, which the caller must unpack itself.
		/// </summary>
		[DispId(8)]
		[return: MarshalAs(UnmanagedType.Struct)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		object GetRows([In] int Count);

		[DispId(9)]
		TableFilter Filter
		{
			[DispId(9)]
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		[DispId(10)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Sort([In][MarshalAs(UnmanagedType.Struct)] object Property, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Descending);

		[DispId(1610743822)]
		[return: MarshalAs(UnmanagedType.IDispatch)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		object ExecSQL([In][MarshalAs(UnmanagedType.BStr)] string SQLCommand);
	}

	[Guid("38F8FD34-2247-4729-BE9E-F34080C67867")]
	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.rdoAccountCategory")]
	public enum rdoAccountCategory
	{
		acStore = 1,
		/// <summary>
		/// acMail has no explicit value, so it takes 2 by incrementing from acStore; together with
		/// acAddressBook at 4, the three members are the distinct bits 1, 2 and 4.
		/// </summary>
		acMail,
		acAddressBook = 4
	}

	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.rdoDefaultFolders")]
	[Guid("0710311C-A3F3-4CF1-9407-87439D38C544")]
	public enum rdoDefaultFolders
	{
		olFolderDeletedItems = 3,
		olFolderOutbox = 4,
		olFolderSentMail = 5,
		olFolderInbox = 6,
		olFolderCalendar = 9,
		olFolderContacts = 10,
		olFolderJournal = 11,
		olFolderNotes = 12,
		olFolderTasks = 13,
		olFolderDrafts = 16,
		olPublicFoldersAllPublicFolders = 18,
		olFolderConflicts = 19,
		olFolderSyncIssues = 20,
		olFolderLocalFailures = 21,
		olFolderServerFailures = 22,
		olFolderJunk = 23,
		olFolderRssSubscriptions = 25,
		olFolderToDo = 28,
		olFolderManagedEmail = 29,
		/// <summary>
		/// Values are fixed by the COM library, not by declaration order: the list jumps from 29 to
		/// 9029, back to 30, then to 9031. New members therefore need explicit values.
		/// </summary>
		olPublicFoldersFavorites = 9029,
		olFolderSuggestedContacts = 30,
		olFolderArchive = 9031,
		olFolderAllItemsSearch = 9032
	}

	/// <summary>
	/// Unlike most enums in this file it has no Guid attribute. Its values step by 100, from
	/// olNoExchange at 0 to olOnline at 800.
	/// </summary>
	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.rdoExchangeConnectionMode")]
	public enum rdoExchangeConnectionMode
	{
		olNoExchange = 0,
		olOffline = 100,
		olCachedOffline = 200,
		olDisconnected = 300,
		olCachedDisconnected = 400,
		olCachedConnectedHeaders = 500,
		olCachedConnectedDrizzle = 600,
		olCachedConnectedFull = 700,
		olOnline = 800
	}

	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.rdoUserPropertyType")]
	public enum rdoUserPropertyType
	{
		olOutlookInternal = 0,
		olText = 1,
		olNumber = 3,
		olDateTime = 5,
		olYesNo = 6,
		olDuration = 7,
		olKeywords = 11,
		olPercent = 12,
		olCurrency = 14,
		olFormula = 18,
		olCombination = 19,
		olInteger = 20
	}

	/// <summary>
	/// Members are listed out of numeric order, but every one has an explicit value, so reordering
	/// lines changes nothing while editing a number changes what is sent.
	/// </summary>
	[Guid("A6474D44-B18C-4A43-9A40-81C9BE0EB8C6")]
	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.PropsRelop")]
	public enum PropsRelop
	{
		RELOP_GE = 3,
		RELOP_GT = 2,
		RELOP_LE = 1,
		RELOP_LT = 0,
		RELOP_NE = 5,
		RELOP_RE = 6,
		RELOP_EQ = 4,
		RELOP_MEMBER_OF_DL = 100
	}

	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.RestrictionKind")]
	[Guid("D73D6E97-1BA2-41A7-9476-879F7DB808C0")]
	public enum RestrictionKind
	{
		RES_AND = 0,
		RES_BITMASK = 6,
		RES_COMPAREPROPS = 5,
		RES_CONTENT = 3,
		RES_EXIST = 8,
		RES_NOT = 2,
		RES_OR = 1,
		RES_PROPERTY = 4,
		RES_SIZE = 7,
		RES_SUBRESTRICTION = 9,
		RES_COMMENT = 10,
		RES_COUNT = 11
	}

	[Guid("823AB0DF-C036-41DE-9A02-005EA9B5191E")]
	[TypeIdentifier("2d5e2d34-bed5-4b9f-9793-a31e26e6806e", "Redemption.ContentFuzzyLevel")]
	public enum ContentFuzzyLevel
	{
		FL_FULLSTRING = 0,
		FL_PREFIX = 2,
		FL_SUBSTRING = 1,
		/// <summary>
		/// The three match modes occupy values 0 to 2, and the flags from 65536 upward are separate
		/// high bits. One mode can therefore be OR-ed with flags, e.g. FL_SUBSTRING | FL_IGNORECASE
		/// = 65537.
		/// </summary>
		FL_IGNORECASE = 65536,
		FL_IGNORENONSPACE = 131072,
		FL_LOOSE = 262144
	}
}
