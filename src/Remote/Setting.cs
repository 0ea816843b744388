/*
 * A modal settings dialog that collects a server address, an account and a password, prefilled
 * from the values the caller passes in. The constructor builds three label and text box rows
 * through Setting_AddRow and adds OK and Cancel buttons. OK copies the inputs into the public
 * fields and sets mResult; Cancel closes the dialog without touching them, so the fields are
 * meaningful only when mResult is true.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Remote
{
    //设置对话框：服务器地址、账号、密码
    public class Setting : Form
    {
        /// <summary>
        /// Stays false unless OK is clicked; Cancel, Escape or closing the window leaves it false
        /// and the three string fields null.
        /// </summary>
        public bool mResult = false;
        public string mServer;
        public string mAccount;
        public string mPassword;

        private TextBox txt_server = new TextBox();
        private TextBox txt_account = new TextBox();
        private TextBox txt_password = new TextBox();

        public Setting(Form owner, string server, string account, string password)
        {
            this.Owner = owner;
            this.Text = "设置";
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterParent;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            // A height of 150 fits three rows spaced 32 pixels apart (box tops at 12, 44 and 76)
            // plus the buttons at y=110.
            this.ClientSize = new Size(300, 150);

            Setting_AddRow(0, "服务器", txt_server, server);
            Setting_AddRow(1, "账号", txt_account, account);
            Setting_AddRow(2, "密码", txt_password, password);
            txt_password.PasswordChar = '*';

            Button btn_ok = new Button();
            btn_ok.Name = "btn_ok";
            btn_ok.Text = "确定";
            btn_ok.Location = new Point(120, 110);
            btn_ok.Click += new EventHandler(btn_ok_Click);
            Button btn_cancel = new Button();
            btn_cancel.Name = "btn_cancel";
            btn_cancel.Text = "取消";
            btn_cancel.Location = new Point(210, 110);
            // Cancel needs no click handler, because a button with a DialogResult ends a modal
            // form with that result.
            btn_cancel.DialogResult = DialogResult.Cancel;
            this.Controls.Add(btn_ok);
            this.Controls.Add(btn_cancel);
            // Enter runs btn_ok_Click and Escape acts as btn_cancel.
            this.AcceptButton = btn_ok;
            this.CancelButton = btn_cancel;
        }

        private void Setting_AddRow(int row, string label, TextBox box, string value)
        {
            Label lbl = new Label();
            lbl.Text = label;
            // Row 2 puts the label at y=79 and the box at y=76; the 3-pixel offset lines the label
            // text up with the box text.
            lbl.Location = new Point(12, 15 + row * 32);
            lbl.Size = new Size(70, 20);
            // Box names come from the row index, so the password box is named "txt_2".
            box.Name = "txt_" + row;
            box.Text = value;
            box.Location = new Point(90, 12 + row * 32);
            box.Size = new Size(195, 20);
            this.Controls.Add(lbl);
            this.Controls.Add(box);
        }

        private void btn_ok_Click(object sender, EventArgs e)
        {
            mServer = txt_server.Text.Trim();
            mAccount = txt_account.Text.Trim();
            // The password is not trimmed, so leading and trailing spaces are kept.
            mPassword = txt_password.Text;
            mResult = true;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
