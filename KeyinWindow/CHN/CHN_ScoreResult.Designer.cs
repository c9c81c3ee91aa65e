namespace KeyinWindow.CHN
{
    partial class CHN_ScoreResult
    {
        /// <summary>
        /// 設計工具所需的變數。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 清除任何使用中的資源。
        /// </summary>
        /// <param name="disposing">如果應該處置 Managed 資源則為 true，否則為 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 元件設計工具產生的程式碼

        /// <summary>
        /// 此為設計工具支援所需的方法 - 請勿使用程式碼編輯器修改
        /// 這個方法的內容。
        /// </summary>
        private void InitializeComponent()
        {
            this.txt_scoreResult = new System.Windows.Forms.TextBox();
            this.txt_errWords = new System.Windows.Forms.TextBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.lb_useTime = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.lb_error = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.lb_score3 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.btn_exit = new System.Windows.Forms.Button();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.panel1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // txt_scoreResult
            // 
            this.txt_scoreResult.BackColor = System.Drawing.Color.Black;
            this.txt_scoreResult.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txt_scoreResult.Font = new System.Drawing.Font("新細明體", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_scoreResult.ForeColor = System.Drawing.Color.White;
            this.txt_scoreResult.Location = new System.Drawing.Point(3, 3);
            this.txt_scoreResult.Multiline = true;
            this.txt_scoreResult.Name = "txt_scoreResult";
            this.txt_scoreResult.ReadOnly = true;
            this.txt_scoreResult.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txt_scoreResult.Size = new System.Drawing.Size(772, 229);
            this.txt_scoreResult.TabIndex = 3;
            // 
            // txt_errWords
            // 
            this.txt_errWords.BackColor = System.Drawing.Color.Black;
            this.txt_errWords.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txt_errWords.Font = new System.Drawing.Font("新細明體", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txt_errWords.ForeColor = System.Drawing.Color.White;
            this.txt_errWords.Location = new System.Drawing.Point(3, 238);
            this.txt_errWords.Multiline = true;
            this.txt_errWords.Name = "txt_errWords";
            this.txt_errWords.ReadOnly = true;
            this.txt_errWords.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txt_errWords.Size = new System.Drawing.Size(772, 150);
            this.txt_errWords.TabIndex = 4;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.lb_useTime);
            this.panel1.Controls.Add(this.label5);
            this.panel1.Controls.Add(this.lb_error);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Controls.Add(this.label2);
            this.panel1.Controls.Add(this.lb_score3);
            this.panel1.Controls.Add(this.label1);
            this.panel1.Controls.Add(this.btn_exit);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(3, 394);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(772, 70);
            this.panel1.TabIndex = 5;
            // 
            // lb_useTime
            // 
            this.lb_useTime.AutoSize = true;
            this.lb_useTime.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lb_useTime.Location = new System.Drawing.Point(501, 26);
            this.lb_useTime.Name = "lb_useTime";
            this.lb_useTime.Size = new System.Drawing.Size(72, 16);
            this.lb_useTime.TabIndex = 16;
            this.lb_useTime.Text = "00分00秒";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label5.Location = new System.Drawing.Point(416, 26);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(88, 16);
            this.label5.TabIndex = 15;
            this.label5.Text = "測驗時間：";
            // 
            // lb_error
            // 
            this.lb_error.AutoSize = true;
            this.lb_error.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lb_error.Location = new System.Drawing.Point(290, 26);
            this.lb_error.Name = "lb_error";
            this.lb_error.Size = new System.Drawing.Size(38, 16);
            this.lb_error.TabIndex = 13;
            this.lb_error.Text = "error";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label3.Location = new System.Drawing.Point(237, 26);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(56, 16);
            this.label3.TabIndex = 12;
            this.label3.Text = "錯誤：";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label2.Location = new System.Drawing.Point(167, 26);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(44, 16);
            this.label2.TabIndex = 11;
            this.label2.Text = "個字 ";
            // 
            // lb_score3
            // 
            this.lb_score3.AutoSize = true;
            this.lb_score3.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lb_score3.Location = new System.Drawing.Point(113, 26);
            this.lb_score3.Name = "lb_score3";
            this.lb_score3.Size = new System.Drawing.Size(49, 16);
            this.lb_score3.TabIndex = 10;
            this.lb_score3.Text = "score3";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label1.Location = new System.Drawing.Point(12, 26);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(104, 16);
            this.label1.TabIndex = 9;
            this.label1.Text = "成績每分鐘：";
            // 
            // btn_exit
            // 
            this.btn_exit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_exit.AutoSize = true;
            this.btn_exit.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btn_exit.Location = new System.Drawing.Point(646, 19);
            this.btn_exit.Name = "btn_exit";
            this.btn_exit.Size = new System.Drawing.Size(86, 31);
            this.btn_exit.TabIndex = 1;
            this.btn_exit.Text = "離  開";
            this.btn_exit.UseVisualStyleBackColor = true;
            this.btn_exit.Click += new System.EventHandler(this.btn_exit_Click);
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.ColumnCount = 1;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.txt_scoreResult, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.panel1, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.txt_errWords, 0, 1);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 3;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 60F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 75F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(778, 467);
            this.tableLayoutPanel1.TabIndex = 6;
            // 
            // CHN_ScoreResult
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(778, 467);
            this.ControlBox = false;
            this.Controls.Add(this.tableLayoutPanel1);
            this.Name = "CHN_ScoreResult";
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "中文評分結果";
            this.Load += new System.EventHandler(this.CHN_ScoreResult_Load);
            this.Shown += new System.EventHandler(this.CHN_ScoreResult_Shown);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TextBox txt_scoreResult;
        private System.Windows.Forms.TextBox txt_errWords;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btn_exit;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Label lb_useTime;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label lb_error;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label lb_score3;
        private System.Windows.Forms.Label label1;
    }
}
