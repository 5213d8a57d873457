/*
 * Renders an html element whose Head and Body setters store their values and append them as
 * children.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace XmlTemplate.WebControls
{
	public class BaseHtml : HtmlGenericControl
	{
		private BaseHead _Head;
		private BaseBody _Body;

		public BaseHtml()
		{
			base.TagName="html";
		}

		public BaseHead Head
		{
			set
			{
				_Head=value;
				// Children render in assignment order, so Head must be set before Body for the
				// head to come first in the page.
				this.Controls.Add(_Head);
			}
			get
			{
				return _Head;
			}
		}

		public BaseBody Body
		{
			set
			{
				_Body=value;
				this.Controls.Add(_Body);
			}
			get
			{
				return _Body;
			}
		}
	}
}
