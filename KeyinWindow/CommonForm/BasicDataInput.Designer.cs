namespace KeyinWindow.CommonForm
{
    partial class BasicDataInput
    {
        /// <summary>
        /// 必要なデザイナー変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージド リソースを破棄する場合は true を指定し、その他の場合は false を指定します。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows フォーム デザイナーで生成されたコード

        /// <summary>
        /// デザイナー サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディターで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            this.cbo_saveDisklist = new System.Windows.Forms.ComboBox();
            this.txt_examMode = new System.Windows.Forms.TextBox();
            this.txt_userID = new System.Windows.Forms.TextBox();
            this.txt_seatNo = new System.Windows.Forms.TextBox();
            this.txt_department = new System.Windows.Forms.TextBox();
            this.txt_userName = new System.Windows.Forms.TextBox();
            this.cbo_libdisklist = new System.Windows.Forms.ComboBox();
            this.label4 = new System.Windows.Forms.Label();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.txt_message = new System.Windows.Forms.Label();
            this.Label3 = new System.Windows.Forms.Label();
            this.txt_TestTime = new System.Windows.Forms.TextBox();
            this.txt_indexSeatNo = new System.Windows.Forms.TextBox();
            this.TextBox8 = new System.Windows.Forms.TextBox();
            this.TextBox7 = new System.Windows.Forms.TextBox();
            this.TextBox6 = new System.Windows.Forms.TextBox();
            this.TextBox5 = new System.Windows.Forms.TextBox();
            this.TextBox4 = new System.Windows.Forms.TextBox();
            this.TextBox3 = new System.Windows.Forms.TextBox();
            this.btn_Exit = new System.Windows.Forms.Button();
            this.Btn_Test2 = new System.Windows.Forms.Button();
            this.cbo_examPaperNolist = new System.Windows.Forms.ComboBox();
            this.Label2 = new System.Windows.Forms.Label();
            this.Label1 = new System.Windows.Forms.Label();
            this.Btn_Test1 = new System.Windows.Forms.Button();
            this.lab_SaveDir = new System.Windows.Forms.Label();
            this.GroupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // cbo_saveDisklist
            // 
            this.cbo_saveDisklist.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.cbo_saveDisklist.FormattingEnabled = true;
            this.cbo_saveDisklist.Location = new System.Drawing.Point(275, 273);
            this.cbo_saveDisklist.MaxLength = 1;
            this.cbo_saveDisklist.Name = "cbo_saveDisklist";
            this.cbo_saveDisklist.Size = new System.Drawing.Size(94, 24);
            this.cbo_saveDisklist.TabIndex = 68;
            this.cbo_saveDisklist.SelectionChangeCommitted += new System.EventHandler(this.cbo_saveDisklist_SelectionChangeCommitted);
            this.cbo_saveDisklist.TextChanged += new System.EventHandler(this.cbo_saveDisklist_TextChanged);
            // 
            // txt_examMode
            // 
            this.txt_examMode.BackColor = System.Drawing.SystemColors.Control;
            this.txt_examMode.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_examMode.ForeColor = System.Drawing.Color.Blue;
            this.txt_examMode.Location = new System.Drawing.Point(275, 185);
            this.txt_examMode.Name = "txt_examMode";
            this.txt_examMode.ReadOnly = true;
            this.txt_examMode.Size = new System.Drawing.Size(43, 27);
            this.txt_examMode.TabIndex = 67;
            // 
            // txt_userID
            // 
            this.txt_userID.BackColor = System.Drawing.SystemColors.Control;
            this.txt_userID.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_userID.ForeColor = System.Drawing.Color.Blue;
            this.txt_userID.Location = new System.Drawing.Point(275, 101);
            this.txt_userID.Name = "txt_userID";
            this.txt_userID.ReadOnly = true;
            this.txt_userID.Size = new System.Drawing.Size(173, 27);
            this.txt_userID.TabIndex = 65;
            // 
            // txt_seatNo
            // 
            this.txt_seatNo.BackColor = System.Drawing.SystemColors.Control;
            this.txt_seatNo.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_seatNo.ForeColor = System.Drawing.Color.Blue;
            this.txt_seatNo.Location = new System.Drawing.Point(436, 17);
            this.txt_seatNo.Name = "txt_seatNo";
            this.txt_seatNo.ReadOnly = true;
            this.txt_seatNo.Size = new System.Drawing.Size(55, 27);
            this.txt_seatNo.TabIndex = 64;
            // 
            // txt_department
            // 
            this.txt_department.BackColor = System.Drawing.SystemColors.Control;
            this.txt_department.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_department.ForeColor = System.Drawing.Color.Blue;
            this.txt_department.Location = new System.Drawing.Point(264, 17);
            this.txt_department.Name = "txt_department";
            this.txt_department.ReadOnly = true;
            this.txt_department.Size = new System.Drawing.Size(107, 27);
            this.txt_department.TabIndex = 63;
            // 
            // txt_userName
            // 
            this.txt_userName.BackColor = System.Drawing.SystemColors.Control;
            this.txt_userName.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_userName.ForeColor = System.Drawing.Color.Blue;
            this.txt_userName.Location = new System.Drawing.Point(84, 17);
            this.txt_userName.Name = "txt_userName";
            this.txt_userName.ReadOnly = true;
            this.txt_userName.Size = new System.Drawing.Size(91, 27);
            this.txt_userName.TabIndex = 62;
            // 
            // cbo_libdisklist
            // 
            this.cbo_libdisklist.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_libdisklist.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.cbo_libdisklist.FormattingEnabled = true;
            this.cbo_libdisklist.Location = new System.Drawing.Point(275, 59);
            this.cbo_libdisklist.Name = "cbo_libdisklist";
            this.cbo_libdisklist.Size = new System.Drawing.Size(96, 24);
            this.cbo_libdisklist.TabIndex = 61;
            this.cbo_libdisklist.SelectedIndexChanged += new System.EventHandler(this.cbo_libdisklist_SelectedIndexChanged);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label4.Location = new System.Drawing.Point(324, 190);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(13, 16);
            this.label4.TabIndex = 60;
            this.label4.Text = "-";
            // 
            // GroupBox1
            // 
            this.GroupBox1.Controls.Add(this.txt_message);
            this.GroupBox1.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.GroupBox1.Location = new System.Drawing.Point(23, 313);
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Size = new System.Drawing.Size(468, 59);
            this.GroupBox1.TabIndex = 57;
            this.GroupBox1.TabStop = false;
            // 
            // txt_message
            // 
            this.txt_message.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txt_message.Location = new System.Drawing.Point(3, 23);
            this.txt_message.Name = "txt_message";
            this.txt_message.Size = new System.Drawing.Size(462, 33);
            this.txt_message.TabIndex = 0;
            this.txt_message.Text = "輸入基本資料後點按下列按鈕進行測驗";
            this.txt_message.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // Label3
            // 
            this.Label3.AutoSize = true;
            this.Label3.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Label3.Location = new System.Drawing.Point(380, 20);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(56, 16);
            this.Label3.TabIndex = 58;
            this.Label3.Text = "座號：";
            // 
            // txt_TestTime
            // 
            this.txt_TestTime.BackColor = System.Drawing.SystemColors.Window;
            this.txt_TestTime.Enabled = false;
            this.txt_TestTime.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_TestTime.ForeColor = System.Drawing.Color.Blue;
            this.txt_TestTime.Location = new System.Drawing.Point(275, 227);
            this.txt_TestTime.Name = "txt_TestTime";
            this.txt_TestTime.ReadOnly = true;
            this.txt_TestTime.Size = new System.Drawing.Size(48, 27);
            this.txt_TestTime.TabIndex = 43;
            this.txt_TestTime.TabStop = false;
            // 
            // txt_indexSeatNo
            // 
            this.txt_indexSeatNo.BackColor = System.Drawing.SystemColors.Window;
            this.txt_indexSeatNo.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_indexSeatNo.ImeMode = System.Windows.Forms.ImeMode.Disable;
            this.txt_indexSeatNo.Location = new System.Drawing.Point(275, 143);
            this.txt_indexSeatNo.MaxLength = 4;
            this.txt_indexSeatNo.Name = "txt_indexSeatNo";
            this.txt_indexSeatNo.Size = new System.Drawing.Size(80, 27);
            this.txt_indexSeatNo.TabIndex = 1;
            // 
            // TextBox8
            // 
            this.TextBox8.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox8.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.TextBox8.Location = new System.Drawing.Point(39, 273);
            this.TextBox8.Name = "TextBox8";
            this.TextBox8.ReadOnly = true;
            this.TextBox8.Size = new System.Drawing.Size(205, 27);
            this.TextBox8.TabIndex = 54;
            this.TextBox8.TabStop = false;
            this.TextBox8.Text = " 6.備份此次作答檔案";
            // 
            // TextBox7
            // 
            this.TextBox7.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox7.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.TextBox7.Location = new System.Drawing.Point(39, 227);
            this.TextBox7.Name = "TextBox7";
            this.TextBox7.ReadOnly = true;
            this.TextBox7.Size = new System.Drawing.Size(205, 27);
            this.TextBox7.TabIndex = 53;
            this.TextBox7.TabStop = false;
            this.TextBox7.Text = " 5.測驗時間（分鐘）";
            // 
            // TextBox6
            // 
            this.TextBox6.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox6.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.TextBox6.Location = new System.Drawing.Point(39, 185);
            this.TextBox6.Name = "TextBox6";
            this.TextBox6.ReadOnly = true;
            this.TextBox6.Size = new System.Drawing.Size(205, 27);
            this.TextBox6.TabIndex = 52;
            this.TextBox6.TabStop = false;
            this.TextBox6.Text = " 4.輸入卷號（4位數字）";
            // 
            // TextBox5
            // 
            this.TextBox5.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox5.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.TextBox5.Location = new System.Drawing.Point(39, 143);
            this.TextBox5.Name = "TextBox5";
            this.TextBox5.ReadOnly = true;
            this.TextBox5.Size = new System.Drawing.Size(205, 27);
            this.TextBox5.TabIndex = 51;
            this.TextBox5.TabStop = false;
            this.TextBox5.Text = " 3.場次座號（4位數字）";
            // 
            // TextBox4
            // 
            this.TextBox4.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox4.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.TextBox4.Location = new System.Drawing.Point(39, 101);
            this.TextBox4.Name = "TextBox4";
            this.TextBox4.ReadOnly = true;
            this.TextBox4.Size = new System.Drawing.Size(205, 27);
            this.TextBox4.TabIndex = 49;
            this.TextBox4.TabStop = false;
            this.TextBox4.Text = " 2.身分證統一編號";
            // 
            // TextBox3
            // 
            this.TextBox3.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox3.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.TextBox3.Location = new System.Drawing.Point(39, 59);
            this.TextBox3.Name = "TextBox3";
            this.TextBox3.ReadOnly = true;
            this.TextBox3.Size = new System.Drawing.Size(205, 27);
            this.TextBox3.TabIndex = 47;
            this.TextBox3.TabStop = false;
            this.TextBox3.Text = " 1.試卷所在磁碟";
            // 
            // btn_Exit
            // 
            this.btn_Exit.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btn_Exit.Location = new System.Drawing.Point(380, 386);
            this.btn_Exit.Name = "btn_Exit";
            this.btn_Exit.Size = new System.Drawing.Size(111, 35);
            this.btn_Exit.TabIndex = 50;
            this.btn_Exit.Text = "離開";
            this.btn_Exit.Click += new System.EventHandler(this.btn_Exit_Click);
            // 
            // Btn_Test2
            // 
            this.Btn_Test2.Enabled = false;
            this.Btn_Test2.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Btn_Test2.Location = new System.Drawing.Point(208, 386);
            this.Btn_Test2.Name = "Btn_Test2";
            this.Btn_Test2.Size = new System.Drawing.Size(111, 35);
            this.Btn_Test2.TabIndex = 48;
            this.Btn_Test2.Text = "測驗二";
            this.Btn_Test2.Click += new System.EventHandler(this.Btn_Test2_Click);
            // 
            // cbo_examPaperNolist
            // 
            this.cbo_examPaperNolist.BackColor = System.Drawing.SystemColors.Window;
            this.cbo_examPaperNolist.Font = new System.Drawing.Font("新細明體", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.cbo_examPaperNolist.Location = new System.Drawing.Point(344, 185);
            this.cbo_examPaperNolist.MaxLength = 4;
            this.cbo_examPaperNolist.Name = "cbo_examPaperNolist";
            this.cbo_examPaperNolist.Size = new System.Drawing.Size(104, 25);
            this.cbo_examPaperNolist.TabIndex = 3;
            this.cbo_examPaperNolist.SelectionChangeCommitted += new System.EventHandler(this.cbo_examPaperNolist_ProcessText);
            this.cbo_examPaperNolist.TextChanged += new System.EventHandler(this.cbo_examPaperNolist_ProcessText);
            this.cbo_examPaperNolist.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.cbo_examPaperNolist_KeyPress);
            // 
            // Label2
            // 
            this.Label2.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Label2.Location = new System.Drawing.Point(181, 21);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(88, 16);
            this.Label2.TabIndex = 42;
            this.Label2.Text = "系級簡稱：";
            // 
            // Label1
            // 
            this.Label1.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Label1.Location = new System.Drawing.Point(31, 22);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(56, 16);
            this.Label1.TabIndex = 38;
            this.Label1.Text = "姓名：";
            // 
            // Btn_Test1
            // 
            this.Btn_Test1.Enabled = false;
            this.Btn_Test1.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Btn_Test1.Location = new System.Drawing.Point(23, 386);
            this.Btn_Test1.Name = "Btn_Test1";
            this.Btn_Test1.Size = new System.Drawing.Size(111, 35);
            this.Btn_Test1.TabIndex = 46;
            this.Btn_Test1.Text = "測驗一";
            this.Btn_Test1.Click += new System.EventHandler(this.Btn_Test1_Click);
            // 
            // lab_SaveDir
            // 
            this.lab_SaveDir.AutoSize = true;
            this.lab_SaveDir.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lab_SaveDir.Location = new System.Drawing.Point(380, 276);
            this.lab_SaveDir.Name = "lab_SaveDir";
            this.lab_SaveDir.Size = new System.Drawing.Size(77, 16);
            this.lab_SaveDir.TabIndex = 69;
            this.lab_SaveDir.Text = "C:\\Ans.belvifen\\";
            // 
            // BasicDataInput
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(519, 447);
            this.ControlBox = false;
            this.Controls.Add(this.lab_SaveDir);
            this.Controls.Add(this.cbo_saveDisklist);
            this.Controls.Add(this.txt_examMode);
            this.Controls.Add(this.txt_userID);
            this.Controls.Add(this.txt_seatNo);
            this.Controls.Add(this.txt_department);
            this.Controls.Add(this.txt_userName);
            this.Controls.Add(this.cbo_libdisklist);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.GroupBox1);
            this.Controls.Add(this.Label3);
            this.Controls.Add(this.txt_TestTime);
            this.Controls.Add(this.txt_indexSeatNo);
            this.Controls.Add(this.TextBox8);
            this.Controls.Add(this.TextBox7);
            this.Controls.Add(this.TextBox6);
            this.Controls.Add(this.TextBox5);
            this.Controls.Add(this.TextBox4);
            this.Controls.Add(this.TextBox3);
            this.Controls.Add(this.btn_Exit);
            this.Controls.Add(this.Btn_Test2);
            this.Controls.Add(this.cbo_examPaperNolist);
            this.Controls.Add(this.Label2);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.Btn_Test1);
            this.Name = "BasicDataInput";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "BasicDataInput";
            this.Load += new System.EventHandler(this.BasicDataInput_Load);
            this.GroupBox1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        internal System.Windows.Forms.GroupBox GroupBox1;
        internal System.Windows.Forms.Label Label3;
        internal System.Windows.Forms.TextBox txt_TestTime;
        internal System.Windows.Forms.TextBox txt_indexSeatNo;
        internal System.Windows.Forms.TextBox TextBox8;
        internal System.Windows.Forms.TextBox TextBox7;
        internal System.Windows.Forms.TextBox TextBox6;
        internal System.Windows.Forms.TextBox TextBox5;
        internal System.Windows.Forms.TextBox TextBox4;
        internal System.Windows.Forms.TextBox TextBox3;
        internal System.Windows.Forms.Button btn_Exit;
        internal System.Windows.Forms.Button Btn_Test2;
        internal System.Windows.Forms.ComboBox cbo_examPaperNolist;
        internal System.Windows.Forms.Label Label2;
        internal System.Windows.Forms.Label Label1;
        internal System.Windows.Forms.Button Btn_Test1;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ComboBox cbo_libdisklist;
        private System.Windows.Forms.TextBox txt_userName;
        private System.Windows.Forms.TextBox txt_department;
        private System.Windows.Forms.TextBox txt_seatNo;
        private System.Windows.Forms.TextBox txt_userID;
        private System.Windows.Forms.TextBox txt_examMode;
        private System.Windows.Forms.ComboBox cbo_saveDisklist;
        private System.Windows.Forms.Label txt_message;
        private System.Windows.Forms.Label lab_SaveDir;

    }
}
