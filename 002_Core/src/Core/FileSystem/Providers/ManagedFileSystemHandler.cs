/*
 * Implements the handler contract with the standard System.IO classes. Only directory creation
 * catches errors, logging them and returning false, while the file methods let exceptions reach
 * the caller.
 */
using System;
using System.IO;
using System.Text;
using Diagnostics2;

namespace Core.FileSystem.Providers {

	#region File classes to handle normal and large paths

	internal sealed class ManagedFileSystemHandler : FileSystemHandler {
		internal ManagedFileSystemHandler() : base("ArchiveRepository.ManagedHandler") { }

		public override bool Exists(string path) {
			// This checks directories only, so a plain file gives false; CheckFileExists covers
			// files.
			return Directory.Exists(path);
		}

		public override bool CreateDirectory(string path) {

			bool created = true;
			try {
				// This creates any missing parent directories and succeeds when the directory
				// already exists.
				Directory.CreateDirectory(path);
			}
			catch (Exception exc) {
				created = false;
				ErrorLogger.GetInstance().WriteError(Guid.Empty, HandlerName, "CreateDirectory", path, exc.Message);
			}

			return created;
		}

		public override FileStream CreateFile(string filePath) {
			// An existing file is cut to zero length, and a missing one is created.
			return new FileStream(filePath, (File.Exists(filePath)) ? FileMode.Truncate : FileMode.Create);
		}

		public override FileStream OpenFile(string filePath) {
			return new FileStream(filePath, FileMode.Open, FileAccess.Read);
		}

		public override StreamWriter StreamWriter(string filePath, bool append, Encoding encoding) {
			return new StreamWriter(filePath, append, encoding);
		}

		public override bool CheckFileExists(string filePath) {
			return File.Exists(filePath);
		}
	}
	#endregion
}
