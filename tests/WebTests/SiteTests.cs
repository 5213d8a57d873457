/*
 * Integration tests that request the SyriVo site through Host.Get and check the returned markup.
 * They cover the start page wrapped in the site template, a postback with an empty field, template
 * choice by query string or by Host.Get's second argument, template edits being picked up,
 * templates without a head or outside the Templates folder, the alerts list and code section
 * trimming. Files the tests write under Site are removed in finally blocks, so a failing assertion
 * leaves nothing behind.
 */
using System;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;
using Xunit;

namespace WebTests
{
	/// <summary>
	/// The SyriVo site on XmlTemplate.WebControls, through the host.
	/// </summary>
	[Collection("host")]
	public class SiteTests
	{
		/// <summary>
		/// Files written under this folder are picked up by later requests to the host.
		/// </summary>
		static readonly string Site = Path.Combine(Host.Root, "SyriVo", "src");

		static string Field(string page, string name)
		{
			// The name goes into the pattern unescaped, and the id attribute must come directly
			// before value; with no match the empty string is returned.
			return Regex.Match(page, "id=\"" + name + "\" value=\"([^\"]*)\"").Groups[1].Value;
		}

		[Fact]
		public void StartPageComesBackInTheSiteTemplate()
		{
			string page = Host.Get("/");
			XmlDocument html = new XmlDocument();
			// LoadXml fails on any unclosed tag, so loading the page checks that the whole
			// response is well-formed.
			html.LoadXml(page);

			Assert.Equal("SyriVo - XML news and code", html.SelectSingleNode("/html/head/title").InnerText);
			// The meta data, like the style sheets and scripts, goes into the head.
			Assert.NotNull(html.SelectSingleNode("/html/head/meta[@name='keywords' and @content='XML, XSL, schema']"));
			Assert.Equal(2, html.SelectNodes("/html/head/link[@rel='stylesheet']").Count);
			Assert.NotNull(html.SelectSingleNode("/html/head/script[@src='js/site.js']"));
			XmlElement body = (XmlElement)html.SelectSingleNode("/html/body");
			// The three attributes are compared as one array, so a failure shows all of them at
			// once.
			Assert.Equal(new[] { "site", "home", "start()" }, new[] { body.GetAttribute("class"), body.GetAttribute("id"), body.GetAttribute("onload") });
			// Static markup keeps its end tags, and the head's link stays out of the title.
			Assert.Contains("<div class=\"top\">SyriVo header</div>", page);
			// The favicon link follows the title's end tag, so it is outside the title text.
			Assert.Contains("</title><link rel=\"icon\" href=\"favicon.ico\" /></head>", page);
			// Trim drops trailing whitespace so the end check only sees markup.
			Assert.EndsWith("</form><p>footer<br />SyriVo</p></body></html>", page.Trim());
			Assert.Contains("<span id=\"served\" style=\"display:inline-block;color:Red;width:120px;\">Served by the template</span>", page);
			// Every control of the page's server form moves, in order, into the content place.
			XmlNode form = html.SelectSingleNode("/html/body/form[@id='pageForm']");
			// Newlines are removed because '.' in Regex does not match '\n' by default.
			Assert.Matches("Welcome to SyriVo.*txtEmail.*btnSubscribe", form.InnerXml.Replace("\n", ""));
			// The second-to-last child of the form must have "5000" as the first line of its
			// trimmed text.
			Assert.Equal("5000", form.LastChild.PreviousSibling.InnerText.Trim().Split('\n')[0]);
		}

		[Fact]
		public void PostBackWithTheFieldLeftEmptyShowsTheValidatorsMessage()
		{
			string page = Host.Get("/");
			// The message is absent on a plain request, so its later presence comes from the
			// postback.
			Assert.DoesNotContain("Enter your e-mail address.", page);
			NameValueCollection form = new NameValueCollection();
			// The hidden values from the first response are sent back with the post.
			form["__VIEWSTATE"] = Field(page, "__VIEWSTATE");
			form["__EVENTVALIDATION"] = Field(page, "__EVENTVALIDATION");
			form["txtEmail"] = "";
			form["btnSubscribe"] = "Subscribe";
			Assert.Contains(">Enter your e-mail address.</span>", Host.Get("/Default.aspx", null, form));
		}

		[Fact]
		public void QueryAndCookieChooseTheTemplateAndAnEditShowsOnTheNextRequest()
		{
			Assert.Contains("<body class=\"plain\"", Host.Get("/?XmlTemplate=Templates/PlainTemplate.xml"));
			Assert.Contains("<body class=\"plain\"", Host.Get("/", "XmlTemplate=Templates/PlainTemplate.xml"));

			string template = Path.Combine(Site, "Templates", "TestEdit.xml");
			try
			{
				// Starts from a copy of the plain template under a name this test owns.
				File.WriteAllText(template, File.ReadAllText(Path.Combine(Site, "Templates", "PlainTemplate.xml")));
				Assert.Contains("<body class=\"plain\"", Host.Get("/?XmlTemplate=Templates/TestEdit.xml"));
				File.WriteAllText(template, File.ReadAllText(template).Replace("class=\"plain\"", "class=\"edited\""));
				string page = null;
				// Makes at most ten requests, pausing 500 ms after each one that lacks the edit;
				// page keeps the last response for the assertion.
				for (int i = 0; i < 10 && !(page = Host.Get("/?XmlTemplate=Templates/TestEdit.xml")).Contains("class=\"edited\""); i++)
					Thread.Sleep(500);
				Assert.Contains("<body class=\"edited\"", page);

				// This template has a form but no content placeholder, so the error text is
				// expected.
				File.WriteAllText(template, "<html xmlns:t=\"http://www.syrivo.net/templates\"><head><title>x</title></head><body><form id=\"f\"></form></body></html>");
				for (int i = 0; i < 10 && !(page = Host.Get("/?XmlTemplate=Templates/TestEdit.xml")).Contains("Template Error"); i++)
					Thread.Sleep(500);
				Assert.Contains("Template Error: You must add a ContentPlaceHolder tag", page);
			}
			finally
			{
				File.Delete(template);
			}
		}

		[Fact]
		public void RequestedTemplateMayHaveNoHeadAndEndTagsButMustBeInTheTemplatesFolder()
		{
			// The template has no head element; the user control sits outside the form and a
			// paragraph follows the form.
			string text = "<html xmlns:t=\"http://www.syrivo.net/templates\"><body class=\"nohead\"><div><t:usercontrol id=\"code\" src=\"~/UserControls/RecentCodeAdditions.ascx\"></t:usercontrol></div>"
				+ "<form id=\"f\"><t:contentplaceholder id=\"MainContent\"></t:contentplaceholder><p>in form</p></form><p>after</p></body></html>";
			try
			{
				File.WriteAllText(Path.Combine(Site, "Templates", "TestNoHead.xml"), text);
				XmlDocument html = new XmlDocument();
				html.LoadXml(Host.Get("/?XmlTemplate=Templates/TestNoHead.xml"));
				// The stylesheet links still appear in a head, even though the template has none.
				Assert.Equal(2, html.SelectNodes("/html/head/link[@rel='stylesheet']").Count);
				Assert.NotNull(html.SelectSingleNode("/html/body/div/h3"));
				Assert.NotNull(html.SelectSingleNode("/html/body/form/p[.='in form']"));
				// The paragraph placed after the form stays the body's last element.
				Assert.Equal("after", html.SelectSingleNode("/html/body/*[last()]").InnerText);

				// The same text outside Templates is ignored, and the site template's body class
				// is served for both ways of asking.
				File.WriteAllText(Path.Combine(Site, "TestOutside.xml"), text);
				Assert.Contains("<body class=\"site\"", Host.Get("/?XmlTemplate=TestOutside.xml"));
				Assert.Contains("<body class=\"site\"", Host.Get("/", "XmlTemplate=TestOutside.xml"));
			}
			finally
			{
				File.Delete(Path.Combine(Site, "Templates", "TestNoHead.xml"));
				File.Delete(Path.Combine(Site, "TestOutside.xml"));
			}
		}

		[Fact]
		public void AlertsShowOnlyTheMatchingTitlesAndHideWhenNoneMatch()
		{
			string page = Host.Get("/");
			// Exactly three cells hold a title containing XML, schema or XSL.
			Assert.Equal(3, Regex.Matches(page, "<td>[^<]*(XML|schema|XSL)[^<]*</td>").Count);
			Assert.DoesNotContain("printer driver", page);

			string folder = Path.Combine(Site, "TestNoMatch");
			try
			{
				// A separate folder with its own XML data whose only alert title matches none of
				// those words.
				Directory.CreateDirectory(Path.Combine(folder, "XML"));
				File.Copy(Path.Combine(Site, "XML", "CodeSections.xml"), Path.Combine(folder, "XML", "CodeSections.xml"));
				DataSet alerts = new DataSet("KBAlertz");
				alerts.Tables.Add("Alert").Columns.Add("Title");
				alerts.Tables[0].Rows.Add("INFO: Mail service update");
				// WriteSchema stores the table layout alongside the row.
				alerts.WriteXml(Path.Combine(folder, "XML", "KBAlertz.xml"), XmlWriteMode.WriteSchema);
				File.WriteAllText(Path.Combine(folder, "Default.aspx"), "<%@ Page Inherits=\"XmlTemplate.WebControls.BasePage\" %><form runat=\"server\"></form>");

				page = Host.Get("/TestNoMatch/");
				Assert.Contains("SyriVo header", page);
				// With no matching title, no element with that id is rendered.
				Assert.DoesNotContain("lstKBAlerts", page);
			}
			finally
			{
				Directory.Delete(folder, true);
			}
		}

		[Fact]
		public void CodeSectionsLoseTheirParagraphTagsAndStopAt255Characters()
		{
			DataSet sections = new DataSet();
			sections.ReadXml(Path.Combine(Site, "XML", "CodeSections.xml"));
			// Row 0 is taken as the short description and row 1 as the long one.
			string shortOne = (string)sections.Tables[0].Rows[0]["Description"], longOne = (string)sections.Tables[0].Rows[1]["Description"];
			string page = Host.Get("/");

			// The short text must appear with its paragraph tags removed, directly between two
			// headings.
			Assert.Contains("</h3>" + shortOne.Replace("<p>", "").Replace("</p>", "") + "<h3>", page);
			// For a 300-character description, characters 0 to 254 appear followed by a newline,
			// and the 256th never does.
			Assert.Contains(longOne.Substring(0, 255) + "\n", page);
			Assert.DoesNotContain(longOne.Substring(0, 256), page);
		}
	}
}
