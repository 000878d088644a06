/*
 * Dialog page that edits up to five product names for a mold and passes them back through
 * Session["pStruct"]. On first load it takes the row count from the pno query string or from the
 * session struct, limits it to 1–5, reveals the matching label and text box pairs, and fills and
 * locks the boxes that already hold names. Save reads the text boxes named by the struct's keys
 * into a new dictionary, stores the struct in the session and closes the window. Cancel and Return
 * reload the window that opened the dialog and then close.
 */
using System.Data;
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Reflection;
using System.Collections.Generic;
using Pat.MMSBLL;

namespace MMS
{
    public partial class EditMoldProName : Pat.MMSBLL.PageBase
    {
        /// <summary>
        /// Kept in ViewState, so each open dialog keeps its own count; the save handler reads it
        /// on a later postback of the same page.
        /// </summary>
        private int ProductNum
        {
            get
            {
                return (ViewState["ProductNum"] != null ? Convert.ToInt32(ViewState["ProductNum"]) : 0);
            }
            set
            {
                this.ViewState["ProductNum"] = value;
            }
        }

        /// <summary>
        /// Returns "Add" until something is stored in ViewState; the value lives only across
        /// postbacks of this page.
        /// </summary>
        public string Mode
        {
            get
            {
                return (ViewState["Mode"] != null ? Convert.ToString(ViewState["Mode"]) : "Add");
            }
            set
            {
                this.ViewState["Mode"] = value;
            }
        }
        public ProdNameStruct ss = new ProdNameStruct();
        protected void Page_Load(object sender, EventArgs e)
        {
            // All setup runs on the first request only; postbacks rely on ViewState to keep
            // visibility, text and styling.
            if (!IsPostBack)
            {
                // An expiry of -1 makes the browser treat the page as already expired, so
                // reopening the dialog fetches fresh content instead of a cached copy.
                Response.Expires = -1;
                //工模号码
                if (Request.QueryString["pno"] != null)
                {
                    string str_pno = Request.QueryString["pno"];
                    //检查输入
                    if (PageBase.IsNumber(str_pno.Trim()))
                    {
                        // Only a numeric pno is accepted; anything else leaves ProductNum at 0.
                        ProductNum = Int32.Parse(str_pno.Trim());
                    }
                }

                // A struct already in the session wins over the query string: its ProdNumber
                // replaces any pno value.
                if (Session["pStruct"] != null)
                {
                    ss = (ProdNameStruct)Session["pStruct"];
                    ProductNum = ss.ProdNumber;
                }
                // Any count outside 1..5 becomes 5; for example, a missing pno gives 0 and is
                // shown as 5 rows, 7 is shown as 5 rows, and 3 stays 3.
                if (ProductNum > 5 || ProductNum < 1)
                {
                    ProductNum = 5;
                }
                // Rows are numbered from 1 because the markup ids run lbl_len1..lbl_len5 and
                // txt_Lens1..txt_Lens5.
                for (int i = 1; i <= ProductNum; i++)
                {
                    string lbl_id = "lbl_len" + i.ToString();
                    Control c1 = FindControl(lbl_id);
                    Type ctrType1 = c1.GetType();
                    // Properties are set through reflection by name; when GetProperty finds no
                    // such property it returns null and that step is skipped.
                    PropertyInfo ppt1 = ctrType1.GetProperty("Text");
                    if (ppt1 != null)
                    {
                        // The label text becomes "#1", "#2" and so on, matching the row number.
                        ppt1.SetValue(c1, "#" + i.ToString(), null);

                    }
                    PropertyInfo ppts = ctrType1.GetProperty("Visible");
                    if (ppts != null)
                    {
                        ppts.SetValue(c1, true, null);
                    }
                    string txt_id = "txt_Lens" + i.ToString();
                    Control c = FindControl(txt_id);
                    Type ctrType = c.GetType();
                    PropertyInfo ppt = ctrType.GetProperty("CssClass");
                    if (ppt != null)
                    {
                        // CSInputControl is the editable look; boxes that already have a saved
                        // name are switched to the read-only style below.
                        ppt.SetValue(c, "CSInputControl", null);

                    }
                    PropertyInfo pptVis = ctrType.GetProperty("Visible");
                    if (pptVis != null)
                    {
                        pptVis.SetValue(c, true, null);
                    }
                }
                try
                {
                    // Each saved entry overwrites the plain setup above for its own box: the text
                    // is filled in, the box gets the read-only style and is disabled.
                    if (ss.ProdDic.Count > 0)
                    {
                        foreach (KeyValuePair<string, string> kvp in ss.ProdDic)
                        {
                            // The result of CutstringEnd on the key is appended to txt_Lens to
                            // pick the box for this entry.
                            string id1 = CutstringEnd(kvp.Key.Trim());
                            string txt_id = "txt_Lens" + id1;
                            Control c = FindControl(txt_id);
                            Type ctrType = c.GetType();
                            PropertyInfo ppt0 = ctrType.GetProperty("Text");
                            if (ppt0 != null)
                            {
                                ppt0.SetValue(c, kvp.Value.ToString(), null);

                            }
                            PropertyInfo ppt = ctrType.GetProperty("CssClass");
                            if (ppt != null)
                            {
                                ppt.SetValue(c, "CSReadOnlyControl", null);

                            }
                            PropertyInfo ppt2 = ctrType.GetProperty("Enabled");
                            if (ppt2 != null)
                            {
                                ppt2.SetValue(c, false, null);

                            }
                        }
                    }
                }
                catch
                {
                }
            }
        }

        public void ResetUI()
        {
        }

        public void CancelButton_Click(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// This handler and the other empty handlers nearby do nothing when raised.
        /// </summary>
        public void SaveButton_Click(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Both script statements act on the dialog's opener: the first reloads it by reassigning
        /// its own address, and then the dialog closes.
        /// </summary>
        public void ReturnButton_Click(object sender, EventArgs e)
        {
            //返回此窗口不做动作
            string script = @"window.dialogArguments.location.href=window.dialogArguments.location.href;window.dialogArguments.location.reload;window.close();";
            // A startup script runs in the browser once the response has loaded, after the
            // postback completes.
            ScriptManager.RegisterStartupScript(this, GetType(), "myscript", script, true);
        }
        protected void CompName_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        protected void btnSave_Click(object sender, ImageClickEventArgs e)
        {
            // The struct to save comes from the session when one exists, so its keys decide which
            // boxes are read.
            Pat.MMSBLL.PageBase.ProdNameStruct s = new Pat.MMSBLL.PageBase.ProdNameStruct();
            if (Session["pStruct"] != null)
            {
                s = (ProdNameStruct)Session["pStruct"];
            }
            else
            {
                // Without a session struct, one key is created per shown row: with ProductNum 3
                // the keys are "1", "2" and "3", each with an empty value.
                s.ProdNumber = ProductNum;

                s.ProdDic = new System.Collections.Generic.Dictionary<string, string>();
                for (int i = 0; i < ProductNum; i++)
                {
                    int j = i + 1;

                    // This guard keeps Add from throwing on a repeated key.
                    if (!s.ProdDic.ContainsKey(j.ToString()))
                    {
                        s.ProdDic.Add(j.ToString(), "");
                    }
                }
            }
            try
            {
                if (s.ProdDic.Count > 0)
                {
                    // Results go into a new dictionary because changing s.ProdDic while
                    // enumerating it would throw InvalidOperationException.
                    Dictionary<string, string> prodDic = new Dictionary<string, string>();
                    foreach (KeyValuePair<string, string> kvp in s.ProdDic)
                    {
                        string index = CutstringEnd(kvp.Key);

                        string txt_id = "txt_Lens" + index;
                        Control c = FindControl(txt_id);
                        Type ctrType = c.GetType();
                        PropertyInfo ppt0 = ctrType.GetProperty("Text");
                        string ln = "";
                        if (ppt0 != null)
                        {
                            // The value saved is the box's current Text. For a disabled box, that
                            // is the name restored from ViewState.
                            ln = ppt0.GetValue(c, null).ToString();
                        }
                        if (!prodDic.ContainsKey(kvp.Key))
                        {
                            prodDic.Add(kvp.Key, ln);
                        }

                    }
                    // The rebuilt dictionary keeps the original keys and maps each one to the text
                    // read from its box.
                    s.ProdDic = prodDic;
                }
            }
            catch
            {
            }
            // The updated struct is stored back in the session, so the calling page and the next
            // opening of this dialog see the new names.
            Session["pStruct"] = s;
            string script = @"window.close();";
            ScriptManager.RegisterStartupScript(this, this.GetType(), "myscript", script, true);
        }

        protected void btnCancel_Click(object sender, ImageClickEventArgs e)
        {
            // Cancel reloads the opener and closes without touching Session["pStruct"], so earlier
            // saved names are kept.
            string script = @"window.dialogArguments.location.href=window.dialogArguments.location.href;window.close();";
            ScriptManager.RegisterStartupScript(this, GetType(), "myscript", script, true);
        }
    }
}
