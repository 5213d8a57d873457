using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace SyriVo.Web
{
	/// <summary>
	/// Holds news feed settings; every string setting falls back to a default when left null, so
	/// page markup may omit any of them.
	/// </summary>
	public abstract class NewsItems : System.Web.UI.UserControl
	{
		protected System.Web.UI.WebControls.PlaceHolder phArrayContents;
		protected System.Web.UI.WebControls.PlaceHolder phHeadlineDelay;
		private string _url;
		private string _newsFilter;
		private string _cacheName;
		private int _cacheDuration;
		private int _headlineDelay;

		public NewsItems()
		{
			Init += new System.EventHandler(Page_Init);
		}

		/// <summary>
		/// A URL to a Moreover XML News feed. 
		/// </summary>
		public string URL
		{
			set
			{
				_url = value;
			}
			get
			{
				// Only null triggers the default; an empty string set from markup is returned as
				// is.
				if (_url == null)
				{
					//Default Moreover search
					return "http://p.moreover.com/cgi-local/page?c=XML%20and%20metadata%20news&o=xml";  
				}
				return _url;
			}
		}

		/// <summary>
		///  An optional keyword filter for the news query.
		/// </summary>
		public string NewsFilter
		{
			set
			{
				_newsFilter = value;
			}
			get
			{
				if (_newsFilter == null)
					return "XML";

				return _newsFilter;
			}     
		}

		public string CacheName
		{
			set
			{
				_cacheName = value;
			}
			get
			{
				if (_cacheName == null)
					return "NewsCache";
            
				return _cacheName;
			}
		}
      
		/// <summary>
		///  The duration within which cached news items will remain within cache.
		/// </summary>
		public int CacheDuration
		{
			set
			{
				_cacheDuration = value;
			}
			get
			{
				return _cacheDuration;
			}
		}
      
		/// <summary>
		/// Unset means zero, and that zero is still written into the page.
		/// </summary>
		public int HeadlineDelay
		{
			set
			{
				_headlineDelay = value;
			}
			get
			{
				return _headlineDelay;
			}
		}
      
		private void Page_Load(object sender, System.EventArgs e)
		{
			LiteralControl lcHeadlineDelay = new LiteralControl();
			// The delay is written as plain text with no formatting, e.g. 5000 renders as "5000".
			lcHeadlineDelay.Text = HeadlineDelay.ToString();
			phHeadlineDelay.Controls.Add(lcHeadlineDelay);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		#region Web Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
