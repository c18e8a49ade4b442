/*
 * Plain holders for a web page's settings and an alert's texts. Each property reads and writes its
 * own backing field, with no checks and no change notice.
 */
namespace EVSAVIK
{
    /// <summary>
    /// Title, message and two button texts for a yes/no alert.
    /// </summary>
    class AlertStruc
    {
        string title;
        public string Title
        {
            get { return title; }
            set
            {
                title = value;

            }
        }
        string message;
        public string Message
        {
            get { return message; }
            set
            {
                message = value;

            }
        }
        string yes;
        public string Yes
        {
            get { return yes; }
            set
            {
                yes = value;
            }
        }
        string no;
		public string No
		{
			get { return no; }
			set
			{
				no = value;
			}
		}
    }
	/// <summary>
	/// Title, address, left image and right label settings for a web page, plus a Cancel alert.
	/// </summary>
	class WebPageStruc
	{
		AlertStruc cancel;
		AlertStruc ok;
		string pageTitle;
		public string PageTitle
		{
			get
			{
				return pageTitle;
			}
			set
			{
				pageTitle = value;
			}
		}
		string webURL;
		public string WebURL
		{
			get
			{
				return webURL;
			}
			set
			{
				webURL = value;
			}
		}
		string imgLeft;
		public string ImgLeft
		{
			get
			{
				return imgLeft;
			}
			set
			{
				imgLeft = value;
			}
		}
       double hasleftImage;
		public double HasleftImage
		{
			get
			{
				return hasleftImage;
			}
			set
			{
				hasleftImage = value;

			}
		}
        #region 内联属性
		/// <summary>
		/// Internal, so only this assembly can set the Cancel alert.
		/// </summary>
		internal AlertStruc Cancel { get => cancel ; set => cancel = value; }
        public string LeftImageJSCode { get; set; }
		string rightLabelText;
        public string RightLabelText
        {
            get { return rightLabelText; }
            set { rightLabelText = value; }
        }

        public string RightLabelJSCode { get; set; }
        public int HasRightLabel { get; set; }
		#endregion
	}
}
