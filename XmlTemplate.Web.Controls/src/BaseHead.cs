/*
 * Renders a head element whose Title and Custom setters store and append each control as a child.
 */
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace XmlTemplate.Web.Controls
{
	public class BaseHead : HtmlGenericControl
	{
		private HtmlGenericControl _Title;
		private PlaceHolder _Custom;

		/// <summary>
		/// Children render in the order these properties are set.
		/// </summary>
		public HtmlGenericControl Title
		{
			get { return _Title; }
			set 
			{
				_Title = value;
				this.Controls.Add(_Title);
			}
		}

		public PlaceHolder Custom
		{
			get { return _Custom; }
			set 
			{
				_Custom = value;
				this.Controls.Add(_Custom);
			}
		}

		public BaseHead() : base() { base.TagName = "head";}
	}
}
