/*
 * Implements the handler contract through FileSystemHelper and FileSystemApi calls instead of
 * System.IO. Directory creation finds the deepest existing ancestor with FindRootPath, then
 * CreateDirectories adds each missing level below it, parent first. Errors are logged and reported
 * as false.
 */
using System;
using System.IO;
using System.Text;
using Core.Native;
using Diagnostics2;

namespace Core.FileSystem.Providers {

	#region File classes to handle normal and large paths
	internal sealed class NativeFileSystemHandler : FileSystemHandler {
		internal NativeFileSystemHandler() : base("ArchiveRepository.NativeHandler") { }

		public override bool Exists(string path) {
			FileAttributes fileAttribs = FileAttributes.Normal;
			// This is true only when the entry exists and its attributes mark it as a directory.
			return FileSystemHelper.Exists(path, out fileAttribs) && FileSystemHelper.IsDirectory(fileAttribs);
		}

		public override bool CreateDirectory(string path) {

			bool created = true;
			try {
				// When anything already exists at path, nothing is created and true is returned.
				if (!FileSystemHelper.Exists(path)) {

					var rootPath = FindRootPath(path);

					// For example, for C:\a\b\c with only C:\a present, the root is C:\a and the
					// split yields b and c; RemoveEmptyEntries drops the empty parts left by
					// doubled or trailing backslashes.
					string[] subDirs = path.Substring(rootPath.Length).Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
					CreateDirectories(rootPath, subDirs);
				}
			}
			catch (Exception exc) {
				created = false;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, HandlerName, "CreateDirectory", path, exc.Message);
			}

			return created;
		}

		public override FileStream CreateFile(string filePath) {
			return FileSystemHelper.CreateFileStream(filePath, FileMode.Create);
		}

		public override FileStream OpenFile(string filePath) {
			// Open reports a missing file rather than creating it, as the managed handler does.
			return FileSystemHelper.CreateFileStream(filePath, FileMode.Open, FileAccess.Read);
		}

		public override StreamWriter StreamWriter(string filePath, bool append, Encoding encoding) {
			return FileSystemHelper.CreateStreamWriter(filePath, append, encoding);
		}

		string FindRootPath(string path) {
			int idx = path.LastIndexOf('\\');
			// The search starts at the parent because the caller has already found path itself
			// missing.
			string rootPath = path.Substring(0, idx);

			while (!FileSystemHelper.Exists(rootPath)) {
				idx = rootPath.LastIndexOf('\\');
				rootPath = rootPath.Substring(0, idx);
			}

			return rootPath;
		}

		void CreateDirectories(string rootPath, string[] subDirs) {

			string _rootPath = rootPath;

			foreach (string dir in subDirs) {
				// The path grows one level at a time, so each parent exists before its child is
				// created.
				_rootPath += @"\" + dir;
				FileSystemHelper.CreateDirectory(_rootPath);
			}
		}

		public override bool CheckFileExists(string filePath) {

			bool exists = true;
			try {
				if (filePath.Length >= FileSystemApi.MAX_FILEPATH_LIMIT) {
					// Long paths get the extended-length prefix so that the attribute lookup
					// accepts them.
					var validPath = GetValidPath(filePath);
					var fileAttribs = FileSystemApi.GetFileAttributes(validPath);
					// An invalid-attributes result returns false here.
					if (fileAttribs == FileSystemApi.INVALID_FILE_ATTRIBUTES) {
						return exists = false;
					}

					return exists = true;
				}
			}
			catch (Exception exc) {
				exists = false;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, HandlerName, "CheckFileExists", filePath, exc.Message);
			}
			return exists;
		}
	}
	#endregion
}
