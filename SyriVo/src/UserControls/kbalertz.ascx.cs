using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace SyriVo.UserControls {
	/// <summary>
	/// Lists support alerts whose titles mention XML, schema or XSL, read from XML/KBAlertz.xml
	/// beside the page; hides the list when nothing matches.
	/// </summary>
	public abstract class kbalertz : System.Web.UI.UserControl {
		protected System.Web.UI.WebControls.DataList lstKBAlerts;

		private void Page_Load(object sender, System.EventArgs e) {
			// Put user code to initialize the page here
			DataSet ds = new DataSet();
			try {
				// Any failure reading or filtering the file is swallowed, so the control then
				// renders with no alert list bound.
				ds.ReadXml(Server.MapPath("XML/KBAlertz.xml"), XmlReadMode.ReadSchema);
				DataView dv = ds.Tables[0].DefaultView;
				// Filter values are quoted with single quotes; an unmatched quote or missing Title
				// column throws and lands in the empty catch.
				dv.RowFilter="Title LIKE '%XML%' OR Title LIKE '%schema%' OR Title LIKE '%XSL%'";
				if (dv.Count == 0) {
					lstKBAlerts.Visible = false;
				} else {
					lstKBAlerts.DataSource = dv;
					lstKBAlerts.DataBind();
				}
			}
			catch {
				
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
	}
}
