using Core.ViewModel;
using System.Diagnostics;
using System.Windows.Input;

namespace Manager.ViewModel
{
	/// <summary>
	/// Attachment Item View Model
	/// </summary>
	public sealed class AttachmentItemProperty : ViewModelBase
	{
		private string attachmentName;
		private string attachmentFullPath;
		private int attachmentNumber;
		private RelayCommand attachment;

		/// <summary>
		/// Attachment item default constructor.
		/// </summary>
		public AttachmentItemProperty(string attachmentName, string attachmentFullPath, int attachmentNumber)
		{
			this.attachmentName = attachmentName ?? string.Empty;
			this.attachmentFullPath = attachmentFullPath ?? string.Empty;
			this.attachmentNumber = attachmentNumber;
		}

		/// <summary>
		/// View Attachments, When user click on the list item
		/// </summary>
		public ICommand ProcessAttachments => this.attachment ??
				(this.attachment = new RelayCommand(obj =>
		{
			// Empty or whitespace paths do nothing, since starting a process with no file name
			// would throw.
			if (!string.IsNullOrWhiteSpace(this.attachmentFullPath))
			{
				// Opens the file with whatever application the shell associates with it; a missing
				// file or an unassociated type throws here, and the process handle is discarded.
				_ = Process.Start(this.attachmentFullPath);
			}
		}));

		/// <summary>
		/// Set Attachments Name
		/// </summary>
		public string AttachmentName
		{
			get => this.attachmentName;
			set
			{
				this.attachmentName = value;
				RaisePropertyChanged("AttachmentName");
			}
		}

		/// <summary>
		/// Set Attachments full path
		/// </summary>
		public string AttachmentFullPath
		{
			get => this.attachmentFullPath;
			set
			{
				// A null path set here is not replaced, and the command then treats it as empty.
				this.attachmentFullPath = value;
				RaisePropertyChanged("AttachmentFullPath");
			}
		}

		/// <summary>
		/// Set Attachments Number
		/// </summary>
		public int AttachmentNumber
		{
			get => this.attachmentNumber;
			set
			{
				this.attachmentNumber = value;
				RaisePropertyChanged("AttachmentNumber");
			}
		}
	}
}
