/*
 * These classes hold immutable results: a page number with a rectangle for a found image or QR
 * barcode, and a page width and height.
 */
namespace garveLin.Net.Tools
{
	public class ImageLocation
	{
		public readonly bool valid = false;
        public readonly System.Drawing.RectangleF position;
        public readonly int page;

        /// <summary>
        /// Leaves valid false, page 0 and position empty, which marks "nothing found".
        /// </summary>
        public ImageLocation() { }

		public ImageLocation(int page, System.Drawing.RectangleF position)
		{
			valid = true;

			this.page = page;
			this.position = position;
		}
	}


	/// <summary>
	/// Adds no members and only marks the location as a barcode.
	/// </summary>
	public class QRBarcodeLocation : ImageLocation
	{
		public QRBarcodeLocation() : base() { }

		public QRBarcodeLocation(int page, System.Drawing.RectangleF position) : base(page, position) { }
	}


    public class PageSize
    {
        public readonly int width;
        public readonly int height;
        
        public PageSize() { }

        public PageSize(int width, int height)
        {
            this.width = width;
            this.height = height;
        }
    }
}
