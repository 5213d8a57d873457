/*
 * Renders an ASP.NET page inside an XML template. The constructor picks a template file, and
 * AddParsedSubObject holds back the page's own parsed controls. OnInit then builds a control tree
 * from the template and moves those held controls into its content place holder, and OnPreRender
 * writes the title, meta data, scripts, style sheets and body attributes set on the page into that
 * tree. ParseXmlTemplate walks the template once with a forward-only reader, tracking the current
 * parent control. It turns template-namespace elements into place holders, user controls or
 * reflected server controls, and everything else into literal markup, reading the file's bytes
 * through a per-path cache. When no template path is found, every override falls back to plain
 * Page behaviour.
 */
using System;
using System.Diagnostics;
using System.Configuration;
using System.IO; 
using System.Text;
using System.Xml; 
using System.Reflection; 
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web;
using System.Web.Caching;
using System.ComponentModel;

namespace XmlTemplate.WebControls
{
	public class BasePage : Page
	{
		#region Constructor
		/// <summary>
		/// The query string wins over the cookie, and either is mapped to a physical path. A
		/// requested path is kept only if it lies in the folder of the template configured in
		/// appSettings; otherwise the configured template is used. Example: with the setting
		/// Templates/Default.xml, ?XmlTemplate=Templates/Alt.xml is kept. ?XmlTemplate=Alt.xml or
		/// Templates/../Alt.xml resolves outside that folder and is replaced by
		/// Templates/Default.xml.
		/// </summary>
		public BasePage()
		{
			HttpContext context = HttpContext.Current;
			// Without a current HttpContext nothing is set, so XmlTemplate stays null and the page
			// behaves as a plain Page.
			if (context != null)
			{
				// A separate collection owned by the page that receives the parsed markup while a
				// template is in use; it is not the page's Controls, so those controls are not
				// rendered where they were declared.
				_Controls = new ControlCollection(this);
                
				if (context.Request.QueryString["XmlTemplate"] != null)
					this.XmlTemplate = context.Server.MapPath(context.Request.QueryString["XmlTemplate"]);
				else if (context.Request.Cookies["XmlTemplate"] != null)
					this.XmlTemplate = context.Server.MapPath(context.Request.Cookies["XmlTemplate"].Value);

				// A template that the request names must lie in the folder of the configured one.
				String strXmlTemplate = ConfigurationSettings.AppSettings["XmlTemplate"];
				// GetFullPath folds any ".." segments before the prefix test. The appended
				// separator keeps a sibling folder whose name merely starts the same, such as
				// TemplatesOld, from matching, and the ordinal compare is case-sensitive. With no
				// setting, any requested template is dropped.
				if (this.XmlTemplate != null && (strXmlTemplate == null || !Path.GetFullPath(this.XmlTemplate).StartsWith(
					Path.GetDirectoryName(context.Server.MapPath(strXmlTemplate)) + Path.DirectorySeparatorChar, StringComparison.Ordinal)))
					this.XmlTemplate = null;
                                     
				if (this.XmlTemplate == null)
				{
					if (strXmlTemplate!=null)
						this.XmlTemplate = context.Server.MapPath(strXmlTemplate);
				}
			}
		}
		#endregion

		#region Private Variables
		private string _PageTitle;
		private string _PageMetaData;
		private string _PageStyleSheet;
		private string _PageJavaScript;
		private string _PageBodyAttributes;
		/// <summary>
		/// Physical path of the template, or null when the page renders without one.
		/// </summary>
		private string _XmlTemplate=null;

		private BaseHtml _Html;
		/// <summary>
		/// Snapshot of Page.Validators taken in OnInit around building the template tree.
		/// </summary>
		private ValidatorCollection _validators = null;
		/// <summary>
		/// Controls parsed from the page markup, held until AddControls moves them into the content
		/// place holder and clears this collection.
		/// </summary>
		private ControlCollection _Controls = null;
		#endregion

		#region Public Variables
		public BaseHtml Html
		{
			get{ return _Html;}
			set{ _Html=value;}
		}

		public string XmlTemplate
		{
			get{ return _XmlTemplate;}
			set{ _XmlTemplate=value;}
		}

		public string PageTitle
		{
			get{ return _PageTitle;}
			set{ _PageTitle=value;}
		}

		public string PageMetaData
		{
			get{ return _PageMetaData;}
			set{ _PageMetaData=value;}
		}

		public string PageStyleSheet
		{
			get{ return _PageStyleSheet;}
			set{ _PageStyleSheet=value;}
		}

		public string PageJavaScript
		{
			get{ return _PageJavaScript;}
			set{ _PageJavaScript=value;}
		}

		public string PageBodyAttributes
		{
			get{ return _PageBodyAttributes;}
			set
			{
				// Both quote kinds are stripped so the space-separated name=value pairs split
				// cleanly in OnPreRender; class='wide' becomes class=wide. A value containing a
				// space is split into separate pairs there.
				string AttrList=value.Replace("\"","");
				AttrList=AttrList.Replace("'","");
				_PageBodyAttributes=AttrList;
			}
		}
		#endregion

		/// <summary>
		/// Called for each control parsed from the page markup; while a template is in use they go
		/// to _Controls instead of the page, so the template tree built in OnInit can take them.
		/// </summary>
		protected override void AddParsedSubObject(Object obj)
		{
			if (this.XmlTemplate != null)
				_Controls.Add((Control) obj);
			else
				base.Controls.Add((Control)obj);
		}

		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
            
			if (this.XmlTemplate!=null)
			{
				// The page's validators are copied before the template is built and re-added
				// after, so the same validator references stay registered in Page.Validators once
				// their controls have been moved into the template tree.
				if (base.Validators.Count > 0)
				{
					_validators = new ValidatorCollection();
					foreach (BaseValidator validator in base.Validators)
						_validators.Add(validator);
				}
				this.Html = ParseXmlTemplate();

				if (_validators != null)
				{
					foreach (BaseValidator validator in _validators)
						base.Validators.Add(validator);
				}
				// The template tree becomes a child of the page, while the parsed markup waits in
				// _Controls rather than in the page's Controls.
				this.Controls.Add(Html);
			}
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
            
			// Runs after the page's load and event handling, so values the page assigns to these
			// properties by then still reach the template. Head, Title and Custom exist because
			// ParseXmlTemplate creates them with the head element or, if there is none, with the
			// body.
			if (this.XmlTemplate != null)
			{
				if (PageTitle!=null)
				{
					// The title text from the template is discarded and replaced by PageTitle.
					Html.Head.Title.Controls.Clear();
					Html.Head.Title.Controls.Add(new LiteralControl(PageTitle));
				}

				if (PageMetaData != null)
					Html.Head.Custom.Controls.Add(new LiteralControl(PageMetaData));

				if (PageJavaScript != null)
				{
					StringBuilder sbJavaScript=new StringBuilder();
					// Entries are not trimmed, so "a.js, b.js" gives a second src of " b.js"; each
					// entry becomes its own script literal in Custom.
					string[] strJavaScript=_PageJavaScript.Split(',');
					foreach (string strScript in strJavaScript)
					{
						sbJavaScript.Append("<script language=\"javascript\" src=\"");
						sbJavaScript.Append(strScript);
						sbJavaScript.Append("\"></script>");
						Html.Head.Custom.Controls.Add(new LiteralControl(sbJavaScript.ToString()));
						// Resetting Length reuses the builder so each literal holds only one tag.
						sbJavaScript.Length=0;
					}
				}

				if (PageStyleSheet != null)
				{
					StringBuilder sbStyleSheet=new StringBuilder();
					string[] strStyles=PageStyleSheet.Split(',');
					foreach (string strStyle in strStyles)
					{
						sbStyleSheet.Append("<link rel=\"stylesheet\" type=\"text/css\" href=\"");
						sbStyleSheet.Append(strStyle);
						sbStyleSheet.Append("\" />");
						Html.Head.Custom.Controls.Add(new LiteralControl(sbStyleSheet.ToString()));
						sbStyleSheet.Length=0;
					}
				}

				if (PageBodyAttributes != null)
				{
					try
					{
						// Pairs are split on '=' and only the first two parts are used.
						// "onload=init() class=wide" gives onload → init() and class → wide, while
						// "x=a=b" gives x → a, and a bare "nowrap" is skipped. An exception stops
						// the remaining pairs and is swallowed.
						string[] strAttributes=PageBodyAttributes.Split(' ');
						foreach(string strAttr in strAttributes)
						{
							string[] strParts=strAttr.Split('=');
							if (strParts.Length<2)
								continue;
							string attrName=strParts[0];
							string attrValue=strParts[1];

							Html.Body.Attributes.Add(attrName,attrValue);
						}
					}
					catch{}
				}
			}
			
		}

		/// <summary>
		/// WriteTo copies the whole buffer regardless of Position. The copy is rewound so each
		/// caller reads from the start with its own position, while the cached stream itself is
		/// only passed here.
		/// </summary>
		private Stream CopyStream(MemoryStream ms)
		{
			MemoryStream outStream=new MemoryStream(); 
			ms.WriteTo(outStream); 
			outStream.Position=0; 
			return outStream; 
		} 
        
		private Stream GetXmlTemplate()
		{
			// Cache entries are keyed by the template's physical path.
			if (Cache.Get(this.XmlTemplate)!=null)
			{
				MemoryStream ms =(MemoryStream)Cache.Get(this.XmlTemplate);
				ms.Position=0;
				return CopyStream(ms);
			}
			else
			{
				System.IO.FileStream file = null;
				try
				{
					file = new System.IO.FileStream(this.XmlTemplate, System.IO.FileMode.Open, System.IO.FileAccess.Read);
					MemoryStream ms =new MemoryStream(); 
					byte[] buffer=new byte[1024]; 
					int count; 
					// Reads in 1024-byte chunks until Read returns 0 at end of file.
					while ((count=file.Read(buffer,0,buffer.Length))!=0)
						ms.Write(buffer,0,count);
                    
					ms.Position=0; 
					// The file dependency drops the cached bytes when the template file changes,
					// so the next request reads it again.
					CacheDependency dependency = new CacheDependency(new String[] {this.XmlTemplate}); 
					Cache.Insert(this.XmlTemplate, ms, dependency); 
                    
					return CopyStream(ms);
				}
				catch (Exception ex)
				{
					// Any read or cache failure is rethrown with the path, so the error names the
					// file.
					throw new ApplicationException("Unable to cache XML template (" + ex.Message + "): " + this.XmlTemplate);
				}
				finally 
				{ 
					if (file != null)
						file.Close(); 
				}
			}
		}
        
		/// <summary>
		/// One forward pass, in which targetCtl is the control that receives whatever comes next.
		/// Opening html, head, title, body, form and place holder elements move it down; end tags
		/// of title, form and place holders move it back. Names are lower-cased before comparing,
		/// so ContentPlaceHolder or UserControl match too, and matching rests on string value
		/// equality with the name-table entries.
		/// </summary>
		private BaseHtml ParseXmlTemplate()
		{
			Trace.Warn("Start ParseXmlTemplate");
			bool ready= false;
			XmlTextReader reader=null; 
			BaseHtml root=null;
			Control targetCtl=null;
            
			try
			{
				reader =new XmlTextReader(GetXmlTemplate()); 
				// A null resolver keeps the reader from fetching external DTDs or entities named
				// in the template.
				reader.XmlResolver=null;
                
				object templateXmlNs=reader.NameTable.Add("http://www.syrivo.net/templates"); 
				object templateXmlNsContentPlaceHolder=reader.NameTable.Add("contentplaceholder"); 
				object templateXmlNsUserControl=reader.NameTable.Add("usercontrol"); 
				object templateXmlNsServerControl=reader.NameTable.Add("servercontrol"); 
				object templateXmlNsType=reader.NameTable.Add("type"); 
				object templateXmlHtml=reader.NameTable.Add("html"); 
				object templateXmlHead=reader.NameTable.Add("head"); 
				object templateXmlTitle=reader.NameTable.Add("title"); 
				object templateXmlBody=reader.NameTable.Add("body"); 
				object templateXmlForm=reader.NameTable.Add("form"); 

				while (reader.Read())
				{
					if (reader.NodeType != XmlNodeType.Whitespace && reader.NodeType != XmlNodeType.Comment)
					{
						// Only elements in the template namespace become place holders, user
						// controls or server controls; the namespace is lower-cased as well.
						if (reader.NamespaceURI.ToLower().Equals(templateXmlNs)) 
						{ 
							string idAttr=reader.GetAttribute("id");
                            
							if (reader.LocalName.ToLower().Equals(templateXmlNsContentPlaceHolder)) 
							{ 
								if (reader.NodeType==XmlNodeType.Element)
								{
									PlaceHolder pg=new PlaceHolder();
									if (idAttr!=null)
										pg.ID=idAttr;
                                    
									// Any content place holder marks the template valid, whatever
									// its id; the id is applied only when present.
									ready=true;
                                    
									// A content place holder outside a form still gets a BaseForm
									// created for it.
									if (root.Body.Form==null)
										root.Body.Form=new BaseForm();
									root.Body.Form.Content=pg;
									// The page's held controls are moved in at the point where the
									// place holder appears; a second content place holder replaces
									// Content and finds _Controls already cleared.
									AddControls(pg,root);
									// Only a non-empty place holder becomes the parent, since an
									// empty one has no end tag to step back out of.
									if (!reader.IsEmptyElement)
										targetCtl=pg;
								}
								else if (reader.NodeType==XmlNodeType.EndElement)
									targetCtl=targetCtl.Parent;
                                
							} 
							else if (reader.LocalName.ToLower().Equals(templateXmlNsUserControl) && reader.NodeType==XmlNodeType.Element) 
							{ 
								try 
								{ 
									Control userControl = LoadControl(reader.GetAttribute("src")); 
									// GetAttribute returns null when id is absent, which is not
									// the empty string, so a missing id assigns null and only
									// id="" leaves the ID alone.
									if (idAttr!=string.Empty)
										userControl.ID=idAttr;
                                    
									targetCtl.Controls.Add(userControl); 
								} 
								catch (Exception ex) 
								{ 
									throw new ApplicationException("Error loading template user control.", ex); 
								}
							} 
							else if (reader.LocalName.ToLower().Equals(templateXmlNsServerControl) && reader.NodeType==XmlNodeType.Element) 
							{ 
								// Expected as "class name, assembly", split at the first comma:
								// "My.Controls.Banner, My.Controls" gives class My.Controls.Banner
								// and assembly My.Controls. A value without a comma makes IndexOf
								// return -1 and Substring throw, which is reported as a server
								// control error.
								string type=reader.GetAttribute("type");

								try 
								{ 
									Type controlType=null;
									object serverControl=null;
									if (Cache.Get(type) == null) 
									{ 
										string className=type.Substring(0, type.IndexOf(",")).Trim();
										string assemblyInfo=type.Substring(type.IndexOf(",") + 1 ).Trim();
                                                                           
										Assembly controlAssembly=LoadAssembly(assemblyInfo);
										// The class lookup ignores case and throws when the type
										// is missing; only the parameterless constructor is used.
										controlType=controlAssembly.GetType(className, true, true);
										ConstructorInfo ci=controlType.GetConstructor(new Type[0]);
										serverControl=ci.Invoke(null);
										// The constructor is cached under the type string with no
										// dependency, so later requests skip loading the assembly
										// and the type.
										Cache.Insert(type, ci); 
									} 
									else
									{ 
										serverControl=((ConstructorInfo)Cache[type]).Invoke(null);
										controlType=serverControl.GetType();
									} 
                 
									// Every attribute except type is matched case-insensitively to
									// a public instance property. Its text is converted with the
									// TypeDescriptor converter for the setter's parameter type, so
									// Visible="false" sets the bool false and id sets Control.ID.
									// Attributes with no such property are ignored.
									while(reader.MoveToNextAttribute())
									{
										if (!reader.LocalName.ToLower().Equals(templateXmlNsType))
										{
											// This section interrogates the control to determine if the assigned property 
											// name in the XML template is a valid property, and to determine the parameter 
											// type 
											PropertyInfo propInfo=controlType.GetProperty(reader.LocalName, 
												BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.Public); 

											if (propInfo != null)
											{
												ParameterInfo[] parameters=propInfo.DeclaringType.GetProperty(reader.LocalName, 
													BindingFlags.IgnoreCase | BindingFlags.Instance 
													| BindingFlags.Public).GetSetMethod().GetParameters();

												object typedValue=TypeDescriptor.GetConverter(parameters[0].ParameterType).ConvertFrom(reader.Value);

												propInfo.SetValue(serverControl, typedValue, null);
											}
										}
									} 
                                    
									targetCtl.Controls.Add((Control)serverControl); 
								} 
								catch (Exception ex) 
								{ 
									// Any failure in loading, constructing or setting properties
									// is wrapped with the type string.
									throw new ApplicationException("Error loading template server control: " + type, ex); 
								} 
							} 
						} 
						else if (reader.LocalName.ToLower().Equals(templateXmlHtml)) 
						{
							if (reader.NodeType==XmlNodeType.Element)
							{
								// A new html element replaces the root, so only the last one's
								// tree is returned.
								root=new BaseHtml();
								targetCtl=root;
							}
						}
						else if (reader.LocalName.ToLower().Equals(templateXmlHead)) 
						{
							if (reader.NodeType==XmlNodeType.Element)
							{
								BaseHead head=new BaseHead();
								// Custom is the place holder where OnPreRender adds meta data,
								// scripts and style sheets.
								head.Custom=new PlaceHolder();
								root.Head=head;
								targetCtl=head;
							}
						}
						else if (reader.LocalName.ToLower().Equals(templateXmlTitle)) 
						{
							if (reader.NodeType==XmlNodeType.Element)
							{
								HtmlGenericControl title=new HtmlGenericControl("title");
								root.Head.Title=title;
								targetCtl=title;

							}
							else
								targetCtl=root.Head;
						}
						else if (reader.LocalName.ToLower().Equals(templateXmlBody))
						{
							if (reader.NodeType==XmlNodeType.Element)
							{
								BaseBody body=new BaseBody();
								// Body attributes are copied verbatim; MoveToElement returns the
								// reader from the last attribute to the element before the next
								// Read.
								while(reader.MoveToNextAttribute())
									body.Attributes.Add(reader.Name, reader.Value);
								reader.MoveToElement();
                                
								root.Body=body;
								targetCtl=body;
                                
								// A template with no head still gets one, with an empty title and
								// Custom, so OnPreRender can set the title and head entries.
								if (root.Head==null)
								{
									root.Head=new BaseHead();
									root.Head.Title=new HtmlGenericControl("title");
									root.Head.Custom=new PlaceHolder();
								}
							}
						}
						else if (reader.LocalName.ToLower().Equals(templateXmlForm))
						{
							if (reader.NodeType==XmlNodeType.Element)
							{
								string idAttr=reader.GetAttribute("id");
                                
								BaseForm form=new BaseForm();
								// Without an id, or with id="", the form is named pageForm.
								form.ID=(idAttr==null || idAttr==string.Empty)?"pageForm":idAttr;
                                
								root.Body.Form=form;
								targetCtl=form;
							}
							else if(reader.NodeType==XmlNodeType.EndElement)
								targetCtl=targetCtl.Parent;
						}
						
						else if (targetCtl != null) 
						{ 
							LiteralControl literal=new LiteralControl(); 
							if (reader.NodeType==XmlNodeType.Element) 
								literal.Text =WriteStartElement(reader); 
							else if (reader.NodeType==XmlNodeType.Text) 
								literal.Text = HttpUtility.HtmlEncode(reader.Value); 
							else if (reader.NodeType==XmlNodeType.EndElement) 
								literal.Text =WriteEndElement(reader.LocalName); 
							targetCtl.Controls.Add(literal); 
						} 
					} 
				} 
			} 
			catch (Exception ex) 
			{ 
				// The whole pass is rethrown as one ApplicationException carrying the inner
				// message.
				throw new ApplicationException("Template file cannot be parsed:" + ex.Message); 
			} 
			finally
			{
				if (reader != null) 
					reader.Close(); 
			}

			Trace.Warn("End ParseXmlTemplate");

			// Checked after the reader is closed; a template that parsed but had no content place
			// holder fails here.
			if (ready==false)
				throw new ApplicationException("Template Error: You must add a ContentPlaceHolder tag with an id of \"MainContent\" into the template.");  

			return root;
		}
		/// <summary>
		/// Tries the full assembly name first and, on any failure, falls back to a partial-name
		/// load, so a bare "My.Controls" without version or key can still resolve.
		/// </summary>
		private Assembly LoadAssembly(string assemblyInfo)
		{ 
			try
			{
				return Assembly.Load(assemblyInfo);
			} 
			catch 
			{ 
				return Assembly.LoadWithPartialName(assemblyInfo);
			}
		}

		/// <summary>
		/// XmlTextWriter escapes attribute values and writes the element by local name, dropping
		/// any prefix. An empty element closes as "&lt;br /&gt;". WriteRaw with an empty string
		/// only forces the writer to finish the open start tag, so "&lt;p class=\"x\"&gt;" comes
		/// out alone and its end tag arrives later as its own literal.
		/// </summary>
		private string WriteStartElement(XmlReader reader) 
		{ 
			StringWriter sw = new StringWriter(); 
			XmlTextWriter writer = new XmlTextWriter(sw); 
			writer.WriteStartElement(reader.LocalName); 
			writer.WriteAttributes(reader, false); 
			if (reader.IsEmptyElement) 
				writer.WriteEndElement(); 
			else
				writer.WriteRaw(string.Empty); 
			// Flush pushes buffered output into the StringWriter before it is read.
			writer.Flush(); 
			return sw.ToString(); 
		} 

		private string WriteEndElement(string elementName) 
		{ 
			return "</" + elementName + ">"; 
		}

		/// <summary>
		/// Moves the page's held controls into the content place holder in their parsed order. An
		/// HtmlForm among them is not moved itself, only its children, since the template supplies
		/// its own form.
		/// </summary>
		private void AddControls(PlaceHolder content, BaseHtml root) 
		{
			Trace.Warn("Start Add Controls");
			int iCnt=_Controls.Count;
            
			for (int i=0;i<iCnt;i++)
			{
				Control ctl=_Controls[i];
				if (ctl is System.Web.UI.HtmlControls.HtmlForm)
				{
					int iFormCnt=ctl.Controls.Count;
					// The form's children are copied to an array first, so the loop walks a fixed
					// list while each one is moved into the place holder.
					Control[] formControls=new Control[iFormCnt];
					ctl.Controls.CopyTo(formControls,0);
					for (int j=0;j<iFormCnt;j++)
					{
						AddControl(formControls[j],content);
					}
				}
				else
					AddControl(ctl,content);
			}
            
			// Clearing leaves nothing held, so a later call adds nothing.
			_Controls.Clear();
			Trace.Warn("End Add Controls");
             
		}

		private void AddControl(Control ctl, PlaceHolder content)
		{
			// For an output-cached user control, the cached control inside it is moved, and
			// nothing is added when that is null.
			if (ctl is System.Web.UI.PartialCachingControl)
			{
				if (((System.Web.UI.PartialCachingControl)ctl).CachedControl != null)
					content.Controls.Add(((System.Web.UI.PartialCachingControl)ctl).CachedControl);
			}
			else
				content.Controls.Add(ctl);
		}
	}
}
