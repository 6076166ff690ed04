using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Drarivan.ImagXpressSdk
{
	/// <summary>
	/// This is the context menu that is shown when a user right clicks on
	/// the <see cref ="ImageXView"/> control.
	/// </summary>
	[ToolboxItem(false)]
	[DesignTimeVisible(false)]
	public class ImagXpressDefaultContextMenu : System.Windows.Forms.ContextMenu
	{
		/// <summary>
		/// Zoom Menu Items
		/// </summary>
		private System.Windows.Forms.MenuItem menuItemZoomMain;
		private System.Windows.Forms.MenuItem menuItemZoom25;
		private System.Windows.Forms.MenuItem menuItemZoom50;
		private System.Windows.Forms.MenuItem menuItemZoom100;
		private System.Windows.Forms.MenuItem menuItemZoom200;
		private System.Windows.Forms.MenuItem menuItemZoom300;
		private System.Windows.Forms.MenuItem menuItemZoom400;
		private System.Windows.Forms.MenuItem menuItemZoom500;
		private System.Windows.Forms.MenuItem menuItemZoomBestFit;
		private System.Windows.Forms.MenuItem menuItemZoomFitToWidth;
		private System.Windows.Forms.MenuItem menuItemZoomFitToHeight;
		private System.Windows.Forms.MenuItem menuItemDither;
		private System.Windows.Forms.MenuItem menuItemAntialias;
		private System.Windows.Forms.MenuItem menuItemSmooth;
		private System.Windows.Forms.MenuItem menuItemImageInfo;

		/// <summary>
		/// Default Constructor
		/// </summary>
		public ImagXpressDefaultContextMenu()
			: base()
		{
			LoadContextMenu();
		}

		/// <summary>
		/// Loads the Context Menu
		/// </summary>
		private void LoadContextMenu()
		{
			// Each leaf item gets its Click handler here, while the Zoom parent only gets a Popup
			// handler below.
			menuItemZoomMain = new System.Windows.Forms.MenuItem("Zoom");
			menuItemZoom25 = new System.Windows.Forms.MenuItem("25%", new System.EventHandler(menuItemZoom25_Click));
			menuItemZoom50 = new System.Windows.Forms.MenuItem("50%", new System.EventHandler(menuItemZoom50_Click));
			menuItemZoom100 = new System.Windows.Forms.MenuItem("100%", new System.EventHandler(menuItemZoom100_Click));
			menuItemZoom200 = new System.Windows.Forms.MenuItem("200%", new System.EventHandler(menuItemZoom200_Click));
			menuItemZoom300 = new System.Windows.Forms.MenuItem("300%", new System.EventHandler(menuItemZoom300_Click));
			menuItemZoom400 = new System.Windows.Forms.MenuItem("400%", new System.EventHandler(menuItemZoom400_Click));
			menuItemZoom500 = new System.Windows.Forms.MenuItem("500%", new System.EventHandler(menuItemZoom500_Click));
			menuItemZoomBestFit = new System.Windows.Forms.MenuItem("Best Fit", new System.EventHandler(menuItemZoomBestFit_Click));
			menuItemZoomFitToWidth = new System.Windows.Forms.MenuItem("Fit To Width", new System.EventHandler(menuItemZoomFitToWidth_Click));
			menuItemZoomFitToHeight = new System.Windows.Forms.MenuItem("Fit To Height", new System.EventHandler(menuItemZoomFitToHeight_Click));
			menuItemDither = new System.Windows.Forms.MenuItem("Dither", new System.EventHandler(menuItemDither_Click));
			menuItemAntialias = new System.Windows.Forms.MenuItem("Antialias", new System.EventHandler(menuItemAntialias_Click));
			menuItemSmooth = new System.Windows.Forms.MenuItem("Smooth", new System.EventHandler(menuItemSmooth_Click));
			menuItemImageInfo = new System.Windows.Forms.MenuItem("Image Info", new System.EventHandler(menuItemImageInfo_Click));

			// Add event handlers
			this.Popup += new System.EventHandler(this.default_Popup);
			// The zoom check marks are rebuilt each time the submenu opens, since the view's zoom
			// or fit mode can change between openings.
			this.menuItemZoomMain.Popup += new System.EventHandler(this.menuItemZoomMain_Popup);

			// Add menuitems
			// Zoom items
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom25);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom50);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom100);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom200);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom300);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom400);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoom500);
			// A "-" caption makes this item a separator between fixed zoom levels and fit modes.
			this.menuItemZoomMain.MenuItems.Add(new System.Windows.Forms.MenuItem("-"));
			this.menuItemZoomMain.MenuItems.Add(menuItemZoomBestFit);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoomFitToWidth);
			this.menuItemZoomMain.MenuItems.Add(menuItemZoomFitToHeight);

			// Main items
			this.MenuItems.Add(menuItemZoomMain);
			this.MenuItems.Add(menuItemDither);
			this.MenuItems.Add(menuItemAntialias);
			this.MenuItems.Add(menuItemSmooth);
			// A "-" caption makes this item a separator that sets Image Info apart from the view
			// toggles.
			this.MenuItems.Add(new System.Windows.Forms.MenuItem("-"));
			this.MenuItems.Add(menuItemImageInfo);
		}

		private void default_Popup(object sender, System.EventArgs e)
		{
			// SourceControl is the control the menu was opened on. The menu may be shown over a
			// control that is not an ImageXView, and then nothing is updated.
			ImageXView iv = ((ContextMenu)sender).SourceControl as ImageXView;
			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;

			// Update menu items
			menuItemDither.Checked = iv.Dithered;
			menuItemAntialias.Checked = iv.Antialias;
			menuItemSmooth.Checked = iv.Smoothing;
			menuItemImageInfo.Enabled = (iv.Image != null);
		}

		private void menuItemDither_Click(object sender, System.EventArgs e)
		{
			MenuItem mitem = (MenuItem)sender;
			ImageXView iv = mitem.GetContextMenu().SourceControl as ImageXView;
			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;
			// Checked was set from the view by the Popup handler just before the menu opened, so
			// inverting it toggles the setting.
			iv.Dithered = !mitem.Checked;
		}

		private void menuItemAntialias_Click(object sender, System.EventArgs e)
		{
			MenuItem mitem = (MenuItem)sender;
			ImageXView iv = mitem.GetContextMenu().SourceControl as ImageXView;
			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;
			iv.Antialias = !mitem.Checked;
		}

		private void menuItemSmooth_Click(object sender, System.EventArgs e)
		{
			MenuItem mitem = (MenuItem)sender;
			ImageXView iv = mitem.GetContextMenu().SourceControl as ImageXView;
			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;
			iv.Smoothing = !mitem.Checked;
		}

		private void menuItemImageInfo_Click(object sender, System.EventArgs e)
		{
			ImageXView iv = ((Menu)sender).GetContextMenu().SourceControl as ImageXView;
			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;
			iv.ShowImageInfo();
		}

		private void menuItemZoomMain_Popup(object sender, System.EventArgs e)
		{
			ImageXView iv = ((Menu)sender).GetContextMenu().SourceControl as ImageXView;

			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;

			// Get current settings
			AutoResizeType autoResize = iv.AutoResize;
			// The value is truncated, not rounded. A factor of 0.25 gives 25, but 1.5 gives 150
			// and 0.999 gives 99, which match no item.
			int currentZoom = (int)(iv.ZoomFactor * 100);

			// Clear all checkmarks
			menuItemZoom25.Checked = false;
			menuItemZoom50.Checked = false;
			menuItemZoom100.Checked = false;
			menuItemZoom200.Checked = false;
			menuItemZoom300.Checked = false;
			menuItemZoom400.Checked = false;
			menuItemZoom500.Checked = false;
			menuItemZoomBestFit.Checked = false;
			menuItemZoomFitToWidth.Checked = false;
			menuItemZoomFitToHeight.Checked = false;

			// Update check marks
			switch (autoResize)
			{
				// Fit modes take priority over the zoom value, and each case returns before the
				// zoom is looked at.
				case AutoResizeType.BestFit:
					menuItemZoomBestFit.Checked = true;
					return;
				case AutoResizeType.FitWidth:
					menuItemZoomFitToWidth.Checked = true;
					return;
				case AutoResizeType.FitHeight:
					menuItemZoomFitToHeight.Checked = true;
					return;
			}
			// Any other zoom, such as 150, leaves every item unchecked because all were cleared
			// above.
			switch (currentZoom)
			{
				case 25:
					menuItemZoom25.Checked = true;
					return;
				case 50:
					menuItemZoom50.Checked = true;
					return;
				case 100:
					menuItemZoom100.Checked = true;
					return;
				case 200:
					menuItemZoom200.Checked = true;
					return;
				case 300:
					menuItemZoom300.Checked = true;
					return;
				case 400:
					menuItemZoom400.Checked = true;
					return;
				case 500:
					menuItemZoom500.Checked = true;
					return;
			}
		}

		private void menuItemZoom25_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 25);
		}

		private void menuItemZoom50_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 50);
		}

		private void menuItemZoom100_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 100);
		}

		private void menuItemZoom200_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 200);
		}

		private void menuItemZoom300_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 300);
		}

		private void menuItemZoom400_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 400);
		}

		private void menuItemZoom500_Click(object sender, System.EventArgs e)
		{
			Zoom(sender, e, 500);
		}

		private void Zoom(object sender, System.EventArgs e, int percent)
		{
			// GetContextMenu walks up from the clicked item to the owning ContextMenu, so it also
			// works for items inside the Zoom submenu.
			ImageXView iv = ((Menu)sender).GetContextMenu().SourceControl as ImageXView;

			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;

			// Check and make sure they are in a autofit zoom type and switch to Crop Image if they are
			switch (iv.AutoResize)
			{
				// Fit and resize modes are changed to CropImage before ZoomFactor is set. A fit
				// mode left in place would be checked by the zoom submenu instead of the chosen
				// percentage, because its Popup handler tests AutoResize first.
				case AutoResizeType.ResizeImage:
				case AutoResizeType.BestFit:
				case AutoResizeType.FitWidth:
				case AutoResizeType.FitHeight:
					iv.AutoResize = AutoResizeType.CropImage;
					break;
			}

			// Set the zoom factor
			switch (percent)
			{
				case 25:
					iv.ZoomFactor = .25;
					return;
				case 50:
					iv.ZoomFactor = .50;
					return;
				case 100:
					iv.ZoomFactor = 1.0;
					return;
				case 200:
					iv.ZoomFactor = 2.0;
					return;
				case 300:
					iv.ZoomFactor = 3.0;
					return;
				case 400:
					iv.ZoomFactor = 4.0;
					return;
				case 500:
					iv.ZoomFactor = 5.0;
					return;
				default:
					// This is reached only for percents outside the seven cases above, and the
					// handlers here never pass one. For example, 150 would give 1.5.
					iv.ZoomFactor = (float)percent / 100;
					return;
			}
		}

		private void menuItemZoomBestFit_Click(object sender, System.EventArgs e)
		{
			AutoSize(sender, e, AutoResizeType.BestFit);
		}

		private void menuItemZoomFitToWidth_Click(object sender, System.EventArgs e)
		{
			AutoSize(sender, e, AutoResizeType.FitWidth);
		}

		private void menuItemZoomFitToHeight_Click(object sender, System.EventArgs e)
		{
			AutoSize(sender, e, AutoResizeType.FitHeight);
		}

		private void AutoSize(object sender, System.EventArgs e, AutoResizeType autoSize)
		{
			ImageXView iv = ((Menu)sender).GetContextMenu().SourceControl as ImageXView;
			// if the SourceControl isn't an ImageXView no changes are required because
			// you can't set its value.
			if (iv == null)
				return;
			// Only AutoResize changes here; ZoomFactor is not touched.
			iv.AutoResize = autoSize;
		}
	}
}
