using System;
using System.Configuration;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml;

namespace XmlTemplate.Web.Controls
{
	public class BasePage : Page
	{
		private string _XmlTemplate = null;
		private BaseHtml _Html;
		private string _PageTitle;
		private string _PageMetaData;
		private string _PageStyleSheet;
		private string _PageJavaScript;
		private string _PageBodyAttributes;
		private ValidatorCollection _validators = null;
		private ControlCollection _Controls = null;

		public BaseHtml Html
		{
			get { return _Html; }
			set { _Html = value; }
		}

		public string XmlTemplate
		{
			get { return _XmlTemplate; }
			set { _XmlTemplate = value; }
		}

		public string PageTitle
		{
			get { return _PageTitle; }
			set { _PageTitle = value; }
		}
		
		public string PageMetaData
		{
			get { return _PageMetaData; }
			set { _PageMetaData = value; }
		}

		public string PageStyleSheet
		{
			get { return _PageStyleSheet; }
			set { _PageStyleSheet = value; }
		}

		public string PageJavaScript
		{
			get { return _PageJavaScript; }
			set { _PageJavaScript = value; }
		}

		public string PageBodyAttributes
		{
			get { return _PageBodyAttributes; }
			set 
			{ 
				string attributes = value.Replace("\"", "");
				attributes = attributes.Replace("'", "");
				_PageBodyAttributes = attributes; 
			}
		}


		public BasePage()
		{
			HttpContext context = HttpContext.Current;

			_Controls = new ControlCollection(this);

			// See if there is a query string
			if (context.Request.QueryString["XmlTemplate"] != null)
				this.XmlTemplate = context.Server.MapPath(context.Request.QueryString["XmlTemplate"]);
			else
				//	See if there is a cookie
				if (context.Request.Cookies["XmlTemplate"] != null)
					this.XmlTemplate = context.Server.MapPath(context.Request.Cookies["XmlTemplate"].Value);

			//	A template that the request names must lie in the folder of the one in web.config.
			string appSetting = ConfigurationSettings.AppSettings["XmlTemplate"];
			if (this.XmlTemplate != null && (appSetting == null || !Path.GetFullPath(this.XmlTemplate).StartsWith(
				Path.GetDirectoryName(context.Server.MapPath(appSetting)) + Path.DirectorySeparatorChar, StringComparison.Ordinal)))
				this.XmlTemplate = null;

			if (this.XmlTemplate == null)
			{
				//	Default from web.config
				if (appSetting != null) 
					this.XmlTemplate = context.Server.MapPath(appSetting);
			}
		}

		protected override void AddParsedSubObject (Object obj) 
		{ 
			if (this.XmlTemplate != null)
				_Controls.Add((Control)obj);
			else
				base.Controls.Add((Control)obj);
		}

		protected override void OnInit(EventArgs e)
		{
			base.OnInit (e);

			if (this.XmlTemplate != null)
			{
				// Saving the validator references before transfer user controls.
				if (base.Validators.Count > 0)
				{
					_validators = new ValidatorCollection();
					foreach	(BaseValidator v in base.Validators)
						_validators.Add(v);
				}

				Html = ParsePageTemplate();
	
				//	Restoring the validator references after transfer user controls.
				if (_validators != null)
				{
					foreach (BaseValidator v in _validators)
						base.Validators.Add(v);
				}

				this.Controls.Add(Html);
			}
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender (e);

			if (this.XmlTemplate != null)
			{
				// This section is a work around to dynamically add a 
				// title, meta tags, styles and such.
				if (PageTitle != null)
				{
					Html.Head.Title.Controls.Clear();
					Html.Head.Title.Controls.Add(new LiteralControl(PageTitle));
				}

				if (PageMetaData != null)
					Html.Head.Custom.Controls.Add(new LiteralControl(PageMetaData));

				if (PageJavaScript != null)
				{
					StringBuilder javaScripts = new StringBuilder();
					
					//	Use a comma delimited string of java scripts.
					foreach (string script in _PageJavaScript.Split(','))
					{
						javaScripts.Append("<script language=\"javascript\" src=\"");
						javaScripts.Append(script);
						javaScripts.Append("\"></script>");
						
						Html.Head.Custom.Controls.Add(new LiteralControl(javaScripts.ToString()));
						javaScripts.Length = 0;
					}
				}

				if (PageStyleSheet != null)
				{
					StringBuilder styleSheets = new StringBuilder();
					
					// Use a comma delimited string of style sheets
					foreach (string sheet in PageStyleSheet.Split(','))
					{
						styleSheets.Append("<link rel=\"stylesheet\" type=\"text/css\" href=\"");
						styleSheets.Append(sheet);
						styleSheets.Append("\" />");

						Html.Head.Custom.Controls.Add(new LiteralControl(styleSheets.ToString()));
						styleSheets.Length = 0;
					}
				}
						
				if (PageBodyAttributes != null)
				{
					//	We allow a space delimited string of key/value pairs.
					try
					{
						foreach (string attr in PageBodyAttributes.Split(' '))
						{
							string[] keyValue = attr.Split('=');
							if (keyValue.Length < 2)
								continue;
							string key = keyValue[0];
							string val = keyValue[1];

							Html.Body.Attributes.Add(key, val);
						}
					}
					catch
					{
						// Do nothing if this fails.
					}
				}
			}
		}

		private BaseHtml ParsePageTemplate()
		{
			Trace.Warn("Start ParsePageTemplate");

			bool isValid = false;
			XmlTextReader reader = null;
			BaseHtml rtnHtml = null;
			Control parent = null;

			try
			{
				reader = new XmlTextReader(XmlTemplate);
				reader.XmlResolver = null;

				// Cache the object to compare.
				object ns = reader.NameTable.Add("http://www.syrivo.net/templates");
				object phName = reader.NameTable.Add("PlaceHolder");
				object ucName = reader.NameTable.Add("UserControl");
				object elHtml = reader.NameTable.Add("html");
				object elHead = reader.NameTable.Add("head");
				object elTitle = reader.NameTable.Add("title");
				object elBody = reader.NameTable.Add("body");
				object elForm = reader.NameTable.Add("form");

				while (reader.Read())
				{
					// Bypass spaces and comments.
					if (reader.NodeType == XmlNodeType.Whitespace || reader.NodeType == XmlNodeType.Comment)
						continue;

					// The namespace has been found.
					if (reader.NamespaceURI.Equals(ns))
					{
						string id = reader.GetAttribute("id");
						if (reader.LocalName.Equals(phName))
						{
							// Place holders can be nested.
							if (reader.NodeType == XmlNodeType.Element)
							{
								PlaceHolder placeholder = new PlaceHolder();
								placeholder.ID = id;
							
								// Replace the main content.
								if (id == "Content")
								{
									isValid = true;
									rtnHtml.Body.Form.Content = placeholder;

									AddControlsFromDerivedPage(placeholder);
								}
								else
									parent.Controls.Add(placeholder);

								// What it holds goes into it; its end moves back to its parent.
								if (!reader.IsEmptyElement)
									parent = placeholder;
							}
							else
							if (reader.NodeType == XmlNodeType.EndElement)
								parent = parent.Parent;
						}
						else
						// These are the user controls.
						if (reader.LocalName.Equals(ucName) && reader.NodeType == XmlNodeType.Element)
						{
							try
							{
								// Create the the user controll from the attribute src.
								Control c = LoadControl(reader.GetAttribute("src"));
								
								// Optional: Give the user control an id.
								if (reader.GetAttribute("id") != string.Empty)
									c.ID = reader.GetAttribute("id");

								// This user control will become a child to it's parent.
								parent.Controls.Add(c);
							}
							catch (Exception e)
							{
								throw new ApplicationException("Error loading user control.", e);
							}
						}
					}
					else
					// This can only be done once.
					if (reader.LocalName.Equals (elHtml))
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							rtnHtml = new BaseHtml();
							parent = rtnHtml;
						}
					}
					else
					// This can only be done once.
					if (reader.LocalName.Equals (elHead))
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							BaseHead head = new BaseHead();
							head.Custom = new PlaceHolder();
							rtnHtml.Head = head;
							parent = head;
						}
					}
					else
					// This can only be done once.
					if (reader.LocalName.Equals(elTitle))
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							HtmlGenericControl title = new HtmlGenericControl("title");
							rtnHtml.Head.Title = title;
							parent = title;
						}
						else
							parent = rtnHtml.Head;
					}
					else
					// This can only be done once.
					if (reader.LocalName.Equals(elBody))
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							BaseBody body = new BaseBody();

							//Body can have attributes.
							while (reader.MoveToNextAttribute())
								body.Attributes.Add(reader.Name, reader.Value);

							// Move the reader back to the element node.  
							reader.MoveToElement();
						
							rtnHtml.Body = body;
							parent = body;

							if (rtnHtml.Head == null)
							{
								rtnHtml.Head = new BaseHead();
								rtnHtml.Head.Title = new HtmlGenericControl("title");
								rtnHtml.Head.Custom = new PlaceHolder();
							}
						}
					}
					else
					// This can only be done once.
					if (reader.LocalName.Equals(elForm))
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							string id = reader.GetAttribute("id");
							BaseForm form = new BaseForm();
							form.ID = (id == null || id == string.Empty) ? "pageForm" : id;
							rtnHtml.Body.Form = form;
							parent = form;
						}
						else
						if (reader.NodeType == XmlNodeType.EndElement)
							parent = parent.Parent;
					}
					else
					//	No individual control, must be a static html tag or plain text
					if (parent != null)
					{
						LiteralControl c = new LiteralControl();
						if (reader.NodeType == XmlNodeType.Element)
							c.Text = WriteStartElement(reader);
						else
						if (reader.NodeType == XmlNodeType.Text)
							c.Text = HttpUtility.HtmlEncode(reader.Value);
						else
						if (reader.NodeType == XmlNodeType.EndElement)
							c.Text = WriteEndElement(reader.LocalName);

						parent.Controls.Add(c);
					}
				}
			}
			catch (Exception e)
			{
				throw new ApplicationException("Template file cannot be parsed:" + e.Message);
			}
			finally
			{
				if (reader != null)
					reader.Close();
			}

			Trace.Warn("End ParsePageTemplate");

			if (!isValid) 
				throw new ApplicationException ("Template Error: You must add a PlaceHolder tag with an id of \"Content\" into the template: ");
			
			return rtnHtml;
		}

		private string WriteStartElement(XmlReader reader)
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("<");
			sb.Append(reader.LocalName);

			//	Since we are not going to clone the reader we can only get the attributes
			//	once and we are going to use it outside of the reader.
			while (reader.MoveToNextAttribute())
			{
				sb.Append(" ");
				sb.Append(reader.LocalName);
				sb.Append("=\"");
				sb.Append(HttpUtility.HtmlAttributeEncode(reader.Value));
				sb.Append("\"");
			}
			
			//	Move the reader back to the element node.  
			reader.MoveToElement();

			sb.Append(reader.IsEmptyElement ? " />" : ">");

			return sb.ToString();
		}

		private string WriteEndElement(string elementName)
		{
			return "</" + elementName + ">";
		}
		
		private void AddControlsFromDerivedPage(PlaceHolder content)
		{
			Trace.Warn("Start Add Controls");

			//	This is only a transfer of ownership.
			//	The derived class will create a multitude of user controls.
			//	There will also be a form object that is of no use to PlaceHolders.
			int total = _Controls.Count;

			//	We have to make sure all the controls have been added.
			int loops = -total;

			try
			{
				while (loops < total)
				{
					Control control = _Controls[0];

					if (control is HtmlForm)
					{
						int cLoops = control.Controls.Count;
						for (int i=-cLoops;i<cLoops;i++) 
						{
							Control c = control.Controls[0];
							AddControl(c, content);
							control.Controls.Remove(c);
							cLoops = control.Controls.Count;
						}
					}
					else
						AddControl(control, content);

					_Controls.Remove(control);
					total = _Controls.Count;
					loops++;
				}
			}
			catch (Exception e)
			{
				content.Controls.AddAt(0, new LiteralControl("error occurred: " + e.StackTrace));
			}
			Trace.Warn("End Add Controls");
		}
		
		private void AddControl(Control ctl, PlaceHolder content)
		{
			if (ctl is PartialCachingControl)
			{
				if (((PartialCachingControl)ctl).CachedControl != null)
					content.Controls.Add(((PartialCachingControl)ctl).CachedControl);
			}
			else
				content.Controls.Add(ctl);
		}
	}
}
