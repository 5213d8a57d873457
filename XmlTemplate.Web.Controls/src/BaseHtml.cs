/*
 * Renders the html root; Head and Body setters store each control and append it as a child.
 */
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace XmlTemplate.Web.Controls
{
	public class BaseHtml : HtmlGenericControl
	{
		private BaseHead _Head;
		private BaseBody _Body;

		public BaseHtml() : base() { base.TagName = "html"; }

		public BaseHead Head
		{
			get 
			{ 
				return _Head;
			}
			set 
			{ 
				_Head = value;
				this.Controls.Add(_Head);
			}
		}

		/// <summary>
		/// Set Head first so the head renders before the body.
		/// </summary>
		public BaseBody Body
		{
			get 
			{
				return _Body;
			}
			set
			{
				_Body = value;
				this.Controls.Add(_Body);
			}
		}
	}
}
