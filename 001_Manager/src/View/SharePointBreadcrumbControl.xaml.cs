/*
 * Turns a click on the connect control into a bubbling ConnectClicked routed event that ancestor
 * elements can handle. ConnectToSharePoint_Click calls RaiseConnectClickedEvent, which builds the
 * event args with this control as Source and raises them. Exceptions at either step are logged
 * through ErrorLogger with an empty Guid and are not rethrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Manager.View
{
	/// <summary>
	/// Interaction logic for SharePointBreadcrumbControl.xaml
	/// </summary>
	public partial class SharePointBreadcrumbControl : UserControl
	{
		/// <summary>
		/// Bubble routing lets any containing element subscribe to ConnectClicked, so a parent view
		/// does not need a direct reference to this control.
		/// </summary>
		public static readonly RoutedEvent ConnectClickedEvent = EventManager.RegisterRoutedEvent("ConnectClicked", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SharePointBreadcrumbControl));

		public SharePointBreadcrumbControl()
		{
			this.InitializeComponent();
		}

		public event RoutedEventHandler ConnectClicked
		{
			add
			{
				AddHandler(ConnectClickedEvent, value);
			}
			remove
			{
				RemoveHandler(ConnectClickedEvent, value);
			}
		}

		void Toggle_Checked(object sender, RoutedEventArgs e)
		{

		}

		void Toggle_Unchecked(object sender, RoutedEventArgs e)
		{

		}

		void BreadcrumbItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{

		}

		/// <summary>
		/// Handlers run during RaiseEvent, so an exception thrown by a subscriber is caught and
		/// logged here.
		/// </summary>
		private void RaiseConnectClickedEvent()
		{
			try
			{
				RoutedEventArgs args = new RoutedEventArgs(ConnectClickedEvent);
				args.Source = this;

				RaiseEvent(args);
			}
			catch (Exception ex)
			{
				ErrorLogger.GetLogger().WriteError(Guid.Empty, "SharePointBreadcrumbControl", "RaiseConnectClickedEvent", ex.Message);
			}
		}

		public void ConnectToSharePoint_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				RaiseConnectClickedEvent();
			}
			catch (Exception ex)
			{
				ErrorLogger.GetLogger().WriteError(Guid.Empty, "SharePointBreadcrumbControl", "ConnectToSharePoint_Click", ex.Message);
			}
		}
	}
}
