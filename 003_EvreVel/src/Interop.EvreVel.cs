/*
 * Declares two enumerations with fixed COM GUIDs: one picks how journals are grouped, the other
 * which way an account and its ID are converted.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace EvreVel
{
/// <summary>Enumeration for groupping journals</summary>
[Guid("21763B40-2D00-4AB5-BCF9-BBF96800D5C8")]
public enum jwGroupJournals
{
	GroupNone = 0,
	GroupSameAccount = 0x1,
	GroupSameAccountSameSign = 0x2,
	/// <summary>
	/// Each level adds one match criterion to the level before it.
	/// </summary>
	GroupSameAccountSameSignSameRef = 0x3
}

/// <summary>Enumeration for resloving account conversion</summary>
[Guid("3B2F5939-43F3-40FC-9639-152D62DFD7E6")]
public enum jwResoveAccount
{
	/// <summary>
	/// Zero is the default value of an unset field of this type.
	/// </summary>
	ResolveNone = 0,
	ResolveAccountFromID = 0x1,
	ResolveIDFromAccount = 0x2
}
}
