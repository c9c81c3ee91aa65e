namespace KeyinWindow.CommonForm
{
    partial class OffLineScore
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.lb_message = new System.Windows.Forms.Label();
            this.btn_score1 = new System.Windows.Forms.Button();
            this.btn_score2 = new System.Windows.Forms.Button();
            this.btn_scoreAll = new System.Windows.Forms.Button();
            this.btn_exit = new System.Windows.Forms.Button();
            this.cbo_saveDisklist = new System.Windows.Forms.ComboBox();
            this.lb_indexSeatNo = new System.Windows.Forms.Label();
            this.lb_examPaperNo = new System.Windows.Forms.Label();
            this.lab_SaveDir = new System.Windows.Forms.Label();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label1.Location = new System.Drawing.Point(41, 25);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(120, 16);
            this.label1.TabIndex = 0;
            this.label1.Text = "作答存放磁碟：";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label2.Location = new System.Drawing.Point(73, 66);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(88, 16);
            this.label2.TabIndex = 1;
            this.label2.Text = "場次座號：";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label3.Location = new System.Drawing.Point(73, 114);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(88, 16);
            this.label3.TabIndex = 2;
            this.label3.Text = "試卷編號：";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.lb_message);
            this.groupBox1.Location = new System.Drawing.Point(17, 141);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(450, 77);
            this.groupBox1.TabIndex = 3;
            this.groupBox1.TabStop = false;
            // 
            // lb_message
            // 
            this.lb_message.AutoSize = true;
            this.lb_message.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lb_message.Location = new System.Drawing.Point(130, 35);
            this.lb_message.Name = "lb_message";
            this.lb_message.Size = new System.Drawing.Size(168, 16);
            this.lb_message.TabIndex = 3;
            this.lb_message.Text = "請按下列按鈕進行評分";
            // 
            // btn_score1
            // 
            this.btn_score1.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btn_score1.Location = new System.Drawing.Point(17, 243);
            this.btn_score1.Name = "btn_score1";
            this.btn_score1.Size = new System.Drawing.Size(108, 38);
            this.btn_score1.TabIndex = 4;
            this.btn_score1.Text = "測驗一評分";
            this.btn_score1.UseVisualStyleBackColor = true;
            this.btn_score1.Click += new System.EventHandler(this.btn_score1_Click);
            // 
            // btn_score2
            // 
            this.btn_score2.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btn_score2.Location = new System.Drawing.Point(131, 243);
            this.btn_score2.Name = "btn_score2";
            this.btn_score2.Size = new System.Drawing.Size(108, 38);
            this.btn_score2.TabIndex = 5;
            this.btn_score2.Text = "測驗二評分";
            this.btn_score2.UseVisualStyleBackColor = true;
            this.btn_score2.Click += new System.EventHandler(this.btn_score2_Click);
            // 
            // btn_scoreAll
            // 
            this.btn_scoreAll.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btn_scoreAll.Location = new System.Drawing.Point(245, 243);
            this.btn_scoreAll.Name = "btn_scoreAll";
            this.btn_scoreAll.Size = new System.Drawing.Size(108, 38);
            this.btn_scoreAll.TabIndex = 6;
            this.btn_scoreAll.Text = "團體評分";
            this.btn_scoreAll.UseVisualStyleBackColor = true;
            this.btn_scoreAll.Click += new System.EventHandler(this.btn_scoreAll_Click);
            // 
            // btn_exit
            // 
            this.btn_exit.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btn_exit.Location = new System.Drawing.Point(359, 243);
            this.btn_exit.Name = "btn_exit";
            this.btn_exit.Size = new System.Drawing.Size(108, 38);
            this.btn_exit.TabIndex = 7;
            this.btn_exit.Text = "結  束";
            this.btn_exit.UseVisualStyleBackColor = true;
            this.btn_exit.Click += new System.EventHandler(this.btn_exit_Click);
            // 
            // cbo_saveDisklist
            // 
            this.cbo_saveDisklist.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbo_saveDisklist.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.cbo_saveDisklist.FormattingEnabled = true;
            this.cbo_saveDisklist.Location = new System.Drawing.Point(167, 22);
            this.cbo_saveDisklist.Name = "cbo_saveDisklist";
            this.cbo_saveDisklist.Size = new System.Drawing.Size(95, 24);
            this.cbo_saveDisklist.TabIndex = 8;
            this.cbo_saveDisklist.SelectedIndexChanged += new System.EventHandler(this.cbo_saveDisklist_SelectedIndexChanged);
            // 
            // lb_indexSeatNo
            // 
            this.lb_indexSeatNo.AutoSize = true;
            this.lb_indexSeatNo.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lb_indexSeatNo.ForeColor = System.Drawing.Color.Blue;
            this.lb_indexSeatNo.Location = new System.Drawing.Point(167, 66);
            this.lb_indexSeatNo.Name = "lb_indexSeatNo";
            this.lb_indexSeatNo.Size = new System.Drawing.Size(0, 16);
            this.lb_indexSeatNo.TabIndex = 9;
            // 
            // lb_examPaperNo
            // 
            this.lb_examPaperNo.AutoSize = true;
            this.lb_examPaperNo.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lb_examPaperNo.ForeColor = System.Drawing.Color.Blue;
            this.lb_examPaperNo.Location = new System.Drawing.Point(167, 114);
            this.lb_examPaperNo.Name = "lb_examPaperNo";
            this.lb_examPaperNo.Size = new System.Drawing.Size(0, 16);
            this.lb_examPaperNo.TabIndex = 10;
            // 
            // lab_SaveDir
            // 
            this.lab_SaveDir.AutoSize = true;
            this.lab_SaveDir.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lab_SaveDir.Location = new System.Drawing.Point(276, 25);
            this.lab_SaveDir.Name = "lab_SaveDir";
            this.lab_SaveDir.Size = new System.Drawing.Size(77, 16);
            this.lab_SaveDir.TabIndex = 70;
            this.lab_SaveDir.Text = "C:\\Ans.csf\\";
            // 
            // OffLineScore
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(488, 302);
            this.ControlBox = false;
            this.Controls.Add(this.lab_SaveDir);
            this.Controls.Add(this.lb_examPaperNo);
            this.Controls.Add(this.lb_indexSeatNo);
            this.Controls.Add(this.cbo_saveDisklist);
            this.Controls.Add(this.btn_exit);
            this.Controls.Add(this.btn_scoreAll);
            this.Controls.Add(this.btn_score2);
            this.Controls.Add(this.btn_score1);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Name = "OffLineScore";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "OffLineScore";
            this.Load += new System.EventHandler(this.OffLineScore_Load);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button btn_score1;
        private System.Windows.Forms.Button btn_score2;
        private System.Windows.Forms.Button btn_scoreAll;
        private System.Windows.Forms.Button btn_exit;
        private System.Windows.Forms.Label lb_message;
        private System.Windows.Forms.ComboBox cbo_saveDisklist;
        private System.Windows.Forms.Label lb_indexSeatNo;
        private System.Windows.Forms.Label lb_examPaperNo;
        private System.Windows.Forms.Label lab_SaveDir;
    }
}
