using System;
using System.Collections.Specialized;
using System.IO;
using System.Runtime.InteropServices;
using System.Drawing;

/// <summary>
/// Path helpers plus a shell call for looking up file-type icons.
/// </summary>
public static class PathUtils
{
	/// <summary>
	/// Defines the different icon sizes that can be requested.
	/// </summary>
	public enum IconSize
	{
		/// <summary>
		/// Represents a 32x32 icon.
		/// </summary>
		Large	= 0,
		/// <summary>
		/// Represents a 16x16 icon.
		/// </summary>
		Small	= 1
	};

	#region Unmanaged Code signatures
	/// <summary>
	/// Size of the display-name buffer marshalled inside SHFILEINFO.
	/// </summary>
	private const int MAX_PATH = 256;
	private const uint SHGFI_ICON = 0x000000100;
	private const uint SHGFI_USEFILEATTRIBUTES = 0x000000010;
	private const uint SHGFI_LINKOVERLAY = 0x000008000;
	private const uint SHGFI_LARGEICON = 0x000000000;
	private const uint SHGFI_SMALLICON = 0x000000001;
	private const uint FILE_ATTRIBUTE_NORMAL = 0x00000080;

	/// <summary>
	/// Field order and string sizes define the structure layout passed to SHGetFileInfo, so
	/// changing them changes what the shell writes.
	/// </summary>
	private struct SHFILEINFO
	{
		public const int NAMESIZE = 80;

		public IntPtr hIcon;
		public int iIcon;
		public uint dwAttributes;

		[MarshalAs (UnmanagedType.ByValTStr, SizeConst=MAX_PATH)]
		public string szDisplayName;
		[MarshalAs (UnmanagedType.ByValTStr, SizeConst=NAMESIZE)]
		public string szTypeName;
	};

	[DllImport("Shell32.dll")]
	private static extern IntPtr SHGetFileInfo(
		string pszPath,
		uint dwFileAttributes,
		ref SHFILEINFO psfi,
		uint cbFileInfo,
		uint uFlags);
	[DllImport("User32.dll")]
	private static extern int DestroyIcon(IntPtr hIcon);
	#endregion

	/// <summary>
	/// Gets a relative path, based on the directory of "absolutePath".
	/// </summary>
	/// <param name="basePath">Path where the realtive path should stem.</param>
	/// <param name="absolutePath">Absolute path to process.</param>
	public static string ToRelativePath(string basePath, string absolutePath)
	{
		// An empty target gives null; an empty base returns the target unchanged.
		if(String.IsNullOrEmpty(absolutePath))
			return null;

		// If there is no relative path, just use the absolutePath.
		if(String.IsNullOrEmpty(basePath))
			return absolutePath;

		// Case 1: Compare base & abs path roots
		if(Path.IsPathRooted(basePath) && Path.IsPathRooted(absolutePath))
			if(String.Compare(Path.GetPathRoot(basePath), Path.GetPathRoot(absolutePath), true) != 0)
				return absolutePath;
		
		// Break paths apart and generate intermediate '..'.  Common root will not be
		// included.
		StringCollection col = new StringCollection();
		// Only the platform separator splits; segments joined by '/' stay as one segment.
		string[] pBase = basePath.Split(Path.DirectorySeparatorChar);
		string[] pAbs = absolutePath.Split(Path.DirectorySeparatorChar);

		// Find commonality from beginning...
		int minLength = Math.Min(pBase.Length, pAbs.Length);
		// Index of the last leading segment shared by both paths, compared without regard to case;
		// -1 means none match.
		int primeCommon = -1;
		for(int i = 0; i < minLength; i++)
		{
			// The mismatch ends the scan, so matching segments after a difference are not treated
			// as common.
			if(String.Compare(pBase[i], pAbs[i], true) != 0)
				break;

			// For base "C:\a\b" and target "C:\a\c\f.txt", this ends at 1, so the result is
			// "..\c\f.txt".
			primeCommon = i;
		}

		// No commonality?  return as absolute...
		if(primeCommon == -1)
			return absolutePath;

		// Now add missing '..' encoding from "basePath" for next common item
		for(int i = primeCommon + 1; i < pBase.Length; i++)
			if(pBase[i].Length > 0)
				col.Add("..");

		// Finally, add differing elements from "absolutePath"
		for(int i = primeCommon + 1; i < pAbs.Length; i++)
			col.Add(pAbs[i]);

		// Build string
		string[] results = new string[col.Count];
		// An empty base segment, as left by a trailing separator, adds no "..", so "C:\a\" behaves
		// like "C:\a".
		col.CopyTo(results, 0);
		string ret = String.Join(Path.DirectorySeparatorChar.ToString(), results);
		// A result that does not begin with a dot gets ".\" so it reads as relative, as in
		// ".\c\f.txt".
		if(!ret.StartsWith("."))
			ret = ".\\" + ret;
		return ret;
	}
	/// <summary>
	/// Gets an absolute path, based on the values specified in "basePath" and "relativePath".
	/// </summary>
	/// <param name="basePath">Path where the realtive path should stem.</param>
	/// <param name="relativePath">Relative path to be changed to an absolute path.</param>
	public static string ToAbsolutePath(string basePath, string relativePath)
	{
		// An empty relative path gives null; an empty base returns the input unchanged.
		if(String.IsNullOrEmpty(relativePath))
			return null;

		// If no relative path specified, just use the relativePath as the absolute path.
		if(String.IsNullOrEmpty(basePath))
			return relativePath;

		// Ok...we delegation to the native object's move forward...
		if(!Path.IsPathRooted(relativePath))
			return Path.GetFullPath(Path.Combine(basePath, relativePath));

		// Path is already absolute...just pass through...
		return relativePath;
	}
	/// <summary>
	/// Returns false for empty input or if the existence check throws.
	/// </summary>
	public static bool IsFile(string potentialFilePath)
	{
		if(!String.IsNullOrEmpty(potentialFilePath))
			try {
				return File.Exists(potentialFilePath);
			} catch(Exception) {
			}

		return false;
	}
	/// <summary>
	/// Returns false for empty input or if the existence check throws.
	/// </summary>
	public static bool IsDirectory(string fullPath)
	{
		if(!String.IsNullOrEmpty(fullPath))
			try {
				return Directory.Exists(fullPath);
			} catch(Exception) {
			}

		return false;
	}

	/// <summary>
	/// Gets an icon from a file extension.
	/// </summary>
	/// <param name="name">Name (e.g. "Foo.TIF") of the extension to use.</param>
	/// <param name="size">Large (32x32) or Small (16x16).</param>
	/// <param name="linkOverlay">Indicates whether a link overlay should be added to the icon.</param>
	/// <returns>The icon for the specified extension.</returns>
	public static Icon GetFileIcon(string name, IconSize size, bool linkOverlay)
	{
		SHFILEINFO shfi = new SHFILEINFO();
		// With SHGFI_USEFILEATTRIBUTES the file need not exist; the icon follows the name's
		// extension.
		uint flags = SHGFI_ICON | SHGFI_USEFILEATTRIBUTES;

		if(linkOverlay)
			flags += SHGFI_LINKOVERLAY;

		/* Check the size specified for return. */
		if(IconSize.Small == size)
		{
			// Flags are distinct bits, so adding them is the same as OR-ing them; the large flag
			// adds 0.
			flags += SHGFI_SMALLICON;
		}
		else
		{
			flags += SHGFI_LARGEICON;
		}

		// The return value is unused; a failed call leaves hIcon zero.
		IntPtr hImg;
		try
		{
			hImg = SHGetFileInfo(name, FILE_ATTRIBUTE_NORMAL, ref shfi,
				(uint)Marshal.SizeOf(shfi), flags);
		}
		catch (DllNotFoundException)
		{
			// No Windows shell (Mono on Linux): the generic application icon stands for every type.
			return (Icon)SystemIcons.Application.Clone();
		}

		/* Copy (clone) the returned icon to a new object, thus allowing us to clean-up properly. */
		Icon icon = (Icon)Icon.FromHandle(shfi.hIcon).Clone();
		// The clone owns its own handle, so destroying the shell's handle here leaves the returned
		// icon usable.
		DestroyIcon(shfi.hIcon); /* Cleanup */
		return icon;
	}
}
