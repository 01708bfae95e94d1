/*
 * Defines the common file-system contract and a factory that picks the native or managed
 * implementation from a product setting. Callers get a handler from CreateHandler, call the
 * abstract operations, and can use the shared helpers built on them.
 */
using System;
using System.IO;
using System.Text;
using Core.Native;
using Diagnostics2;

namespace Core.FileSystem {

	#region File classes to handle normal and large paths
	public abstract class FileSystemHandler {

		#region Fields
		protected readonly string HandlerName;
		#endregion

		#region Methods
		public abstract bool Exists(string path);
		public abstract bool CreateDirectory(string path);
		public abstract FileStream CreateFile(string filePath);
		public abstract FileStream OpenFile(string filePath);
		public abstract StreamWriter StreamWriter(string filePath, bool append, Encoding encoding);
		public abstract bool CheckFileExists(string path);
		#endregion

		#region Constructor
		protected FileSystemHandler(string logCategory) {
			HandlerName = logCategory;
		}
		#endregion

		#region Helper Methods

		public bool CreateDirectoryIfNotExists(string path) {
			// This short-circuits, so an existing directory gives true without calling
			// CreateDirectory.
			return Exists(path) || CreateDirectory(path);
		}

		public static string GetValidPath(string path) {

			try {
				// A relative path makes the Uri constructor throw; the error is logged and the
				// path still gets the plain long-path prefix below.
				var uri = new Uri(path);
				if (uri.IsUnc) { // network drive
					path = path.TrimStart(FileSystemApi._illegalChar);
					return (@"\\?\UNC\" + path);
				}
			}
			catch (System.Exception exception) {
				ErrorLogger.GetInstance().WriteError(Guid.Empty, "FileSystemHandler", "CheckFileExists", exception.Message);
			}

			return (@"\\?\" + path);
		}

		#endregion

		#region Factory
		public static FileSystemHandler CreateHandler() {
			// Each call builds a new handler instance.
			return Product.UseNativeFileSystemApi ?
				new Providers.NativeFileSystemHandler() :
				new Providers.ManagedFileSystemHandler();
		}
		#endregion
	}
	#endregion
}
