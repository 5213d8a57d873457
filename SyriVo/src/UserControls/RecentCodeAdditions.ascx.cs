using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace SyriVo.UserControls {
	public abstract class RecentCodeAdditions : System.Web.UI.UserControl {
		protected System.Web.UI.WebControls.Repeater lstArticles;
		/// <summary>
		/// Removes plain and justified paragraph tags, then keeps at most the first 255 characters;
		/// other markup stays and may be cut midway. A null description throws.
		/// </summary>
		public string StripCharacters(string desc) {
			desc = desc.Replace("<p>","");
			desc = desc.Replace("</p>","");
			desc = desc.Replace("<p align=\"justify\">","");
			if (desc.Length > 255) {
				return desc.Substring(0,255);
				} else {
				return desc;
			}
			}

		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e) {
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e) {
			// Retrieves an XML Document and databinds it to
			// an ASP.NET server control.
			DataSet d = new DataSet();
			// Unlike the alert list there is no catch here, so a missing or malformed file fails
			// the whole page.
			d.ReadXml(Server.MapPath("XML/CodeSections.xml"));

			// Binds the first table only; a file with no elements leaves no table and throws.
			lstArticles.DataSource = d.Tables[0].DefaultView;
			lstArticles.DataBind();
		}

	}

}
