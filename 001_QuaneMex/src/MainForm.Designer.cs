using System;
using System.Drawing;
using System.Windows.Forms;

namespace QuaneMex
{
    partial class MainForm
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
            panelTop = new System.Windows.Forms.Panel();
            btnStartStop = new System.Windows.Forms.Button();
            lblVersion = new System.Windows.Forms.Label();
            btnClearAll = new System.Windows.Forms.Button();
            tableMain = new System.Windows.Forms.TableLayoutPanel();
            grpService = new System.Windows.Forms.GroupBox();
            txtService = new System.Windows.Forms.TextBox();
            btnClearService = new System.Windows.Forms.Button();
            grpOnboarding = new System.Windows.Forms.GroupBox();
            txtOnboarding = new System.Windows.Forms.TextBox();
            btnClearOnboarding = new System.Windows.Forms.Button();
            grpSELDARIO = new System.Windows.Forms.GroupBox();
            panelSELDARIO = new System.Windows.Forms.Panel();
            rb01 = new System.Windows.Forms.RadioButton();
            rb02 = new System.Windows.Forms.RadioButton();
            rb03 = new System.Windows.Forms.RadioButton();
            rb04 = new System.Windows.Forms.RadioButton();
            rb05 = new System.Windows.Forms.RadioButton();
            rb06 = new System.Windows.Forms.RadioButton();
            rb07 = new System.Windows.Forms.RadioButton();
            rb08 = new System.Windows.Forms.RadioButton();
            rb09 = new System.Windows.Forms.RadioButton();
            rb10 = new System.Windows.Forms.RadioButton();
            txtSELDARIO = new System.Windows.Forms.TextBox();
            btnClearSELDARIO = new System.Windows.Forms.Button();
            panelTop.SuspendLayout();
            tableMain.SuspendLayout();
            grpService.SuspendLayout();
            grpOnboarding.SuspendLayout();
            grpSELDARIO.SuspendLayout();
            panelSELDARIO.SuspendLayout();
            SuspendLayout();

            // 
            // panelTop (oben: StartStop, Version, ClearAll)
            // 
            panelTop.Controls.Add(btnStartStop);
            panelTop.Controls.Add(lblVersion);
            panelTop.Controls.Add(btnClearAll);
            panelTop.Dock = System.Windows.Forms.DockStyle.Top;
            panelTop.Location = new System.Drawing.Point(0, 0);
            panelTop.Name = "panelTop";
            panelTop.Size = new System.Drawing.Size(1135, 30);
            panelTop.TabIndex = 0;

            // 
            // btnStartStop (links)
            // 
            btnStartStop.Location = new System.Drawing.Point(4, 4);
            btnStartStop.Name = "btnStartStop";
            btnStartStop.Size = new System.Drawing.Size(60, 26);
            btnStartStop.TabIndex = 0;
            btnStartStop.Text = "Stop";
            btnStartStop.UseVisualStyleBackColor = true;
            btnStartStop.Click += new System.EventHandler(btnStartStop_Click);

            // 
            // lblVersion (zwischen Start/Stop und Clear All)
            // 
            lblVersion.Anchor = System.Windows.Forms.AnchorStyles.Top;
            lblVersion.Location = new System.Drawing.Point(70, 6);
            lblVersion.Name = "lblVersion";
            lblVersion.Size = new System.Drawing.Size(120, 23);
            lblVersion.TabIndex = 1;
            lblVersion.Text = "v 2.0.1";
            lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;

            // 
            // btnClearAll (rechts)
            // 
            btnClearAll.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            btnClearAll.Location = new System.Drawing.Point(1018, 4);
            btnClearAll.Name = "btnClearAll";
            btnClearAll.Size = new System.Drawing.Size(109, 26);
            btnClearAll.TabIndex = 2;
            btnClearAll.Text = "Clear all Logs";
            btnClearAll.UseVisualStyleBackColor = true;
            btnClearAll.Click += new System.EventHandler(btnClearAll_Click);

            // 
            // tableMain (Haupt-Layout ohne Horizontal-Scrollbar)
            // 
            tableMain.ColumnCount = 3;
            tableMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45F));
            tableMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25F));
            tableMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30F));
            tableMain.Controls.Add(grpService, 0, 0);
            tableMain.Controls.Add(grpOnboarding, 1, 0);
            tableMain.Controls.Add(grpSELDARIO, 2, 0);
            tableMain.Dock = System.Windows.Forms.DockStyle.Fill;
            tableMain.Location = new System.Drawing.Point(0, 30);
            tableMain.Name = "tableMain";
            tableMain.Padding = new System.Windows.Forms.Padding(4);
            tableMain.RowCount = 1;
            tableMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            tableMain.Size = new System.Drawing.Size(1135, 502);
            tableMain.TabIndex = 1;

            // 
            // grpService (links)
            // 
            grpService.Controls.Add(txtService);
            grpService.Controls.Add(btnClearService);
            grpService.Dock = System.Windows.Forms.DockStyle.Fill;
            grpService.Font = new Font("Segoe UI", 9F, FontStyle.Bold);
            grpService.Location = new Point(7, 7);
            grpService.Name = "grpService";
            grpService.Size = new Size(501, 488);
            grpService.TabIndex = 0;
            grpService.TabStop = false;
            grpService.Text = "JALNOLIO Service";

            // 
            // txtService
            // 
            txtService.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            txtService.BackColor = System.Drawing.Color.Black;
            txtService.Font = new System.Drawing.Font("Segoe UI", 8F, System.Drawing.FontStyle.Regular);
            txtService.ForeColor = System.Drawing.Color.Silver;
            txtService.Location = new System.Drawing.Point(6, 20);
            txtService.Multiline = true;
            txtService.Name = "txtService";
            txtService.ReadOnly = true;
            txtService.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            txtService.Size = new System.Drawing.Size(489, 434);
            txtService.TabIndex = 0;

            // 
            // btnClearService
            // 
            btnClearService.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            btnClearService.Font = new System.Drawing.Font("Segoe UI", 8F, System.Drawing.FontStyle.Regular);
            btnClearService.Location = new System.Drawing.Point(6, 460);
            btnClearService.Name = "btnClearService";
            btnClearService.Size = new System.Drawing.Size(489, 24);
            btnClearService.TabIndex = 1;
            btnClearService.Text = "Clear";
            btnClearService.UseVisualStyleBackColor = true;
            btnClearService.Click += new System.EventHandler(btnClearService_Click);

            // 
            // grpOnboarding (Mitte)
            // 
            grpOnboarding.Controls.Add(txtOnboarding);
            grpOnboarding.Controls.Add(btnClearOnboarding);
            grpOnboarding.Dock = System.Windows.Forms.DockStyle.Fill;
            grpOnboarding.Font = new Font("Segoe UI", 9F, FontStyle.Bold);
            grpOnboarding.Location = new Point(514, 7);
            grpOnboarding.Name = "grpOnboarding";
            grpOnboarding.Size = new Size(275, 488);
            grpOnboarding.TabIndex = 1;
            grpOnboarding.TabStop = false;
            grpOnboarding.Text = "Onboarding";

            // 
            // txtOnboarding
            // 
            txtOnboarding.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            txtOnboarding.BackColor = System.Drawing.Color.Black;
            txtOnboarding.Font = new System.Drawing.Font("Segoe UI", 8F, System.Drawing.FontStyle.Regular);
            txtOnboarding.ForeColor = System.Drawing.Color.Silver;
            txtOnboarding.Location = new System.Drawing.Point(6, 20);
            txtOnboarding.Multiline = true;
            txtOnboarding.Name = "txtOnboarding";
            txtOnboarding.ReadOnly = true;
            txtOnboarding.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            txtOnboarding.Size = new System.Drawing.Size(263, 434);
            txtOnboarding.TabIndex = 0;

            // 
            // btnClearOnboarding
            // 
            btnClearOnboarding.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            btnClearOnboarding.Font = new System.Drawing.Font("Segoe UI", 8F, System.Drawing.FontStyle.Regular);
            btnClearOnboarding.Location = new System.Drawing.Point(6, 460);
            btnClearOnboarding.Name = "btnClearOnboarding";
            btnClearOnboarding.Size = new System.Drawing.Size(263, 24);
            btnClearOnboarding.TabIndex = 1;
            btnClearOnboarding.Text = "Clear";
            btnClearOnboarding.UseVisualStyleBackColor = true;
            btnClearOnboarding.Click += new System.EventHandler(btnClearOnboarding_Click);

            // 
            // grpSELDARIO (rechts)
            // 
            grpSELDARIO.Controls.Add(panelSELDARIO);
            grpSELDARIO.Controls.Add(txtSELDARIO);
            grpSELDARIO.Controls.Add(btnClearSELDARIO);
            grpSELDARIO.Dock = System.Windows.Forms.DockStyle.Fill;
            grpSELDARIO.Font = new Font("Segoe UI", 9F, FontStyle.Bold);
            grpSELDARIO.Location = new Point(795, 7);
            grpSELDARIO.Name = "grpSELDARIO";
            grpSELDARIO.Size = new Size(333, 488);
            grpSELDARIO.TabIndex = 2;
            grpSELDARIO.TabStop = false;
            grpSELDARIO.Text = "SELDARIO";

            // 
            // panelSELDARIO (Radiobuttons innerhalb des SELDARIO-Panels, mit Umbruch)
            // 
            panelSELDARIO.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            panelSELDARIO.Controls.Add(rb01);
            panelSELDARIO.Controls.Add(rb02);
            panelSELDARIO.Controls.Add(rb03);
            panelSELDARIO.Controls.Add(rb04);
            panelSELDARIO.Controls.Add(rb05);
            panelSELDARIO.Controls.Add(rb06);
            panelSELDARIO.Controls.Add(rb07);
            panelSELDARIO.Controls.Add(rb08);
            panelSELDARIO.Controls.Add(rb09);
            panelSELDARIO.Controls.Add(rb10);
            panelSELDARIO.Location = new System.Drawing.Point(6, 20);
            panelSELDARIO.Name = "panelSELDARIO";
            panelSELDARIO.Size = new System.Drawing.Size(321, 46);
            panelSELDARIO.TabIndex = 0;

            // 
            // Radiobuttons 01–10, 5 Stück pro Zeile, 50 px Abstand
            // 
            rb01.Checked = true;
            rb01.Font = new Font("Segoe UI", 8F);
            rb01.Location = new Point(0, 2);
            rb01.Name = "rb01";
            rb01.Size = new Size(46, 20);
            rb01.TabIndex = 0;
            rb01.TabStop = true;
            rb01.Tag = 1;
            rb01.Text = "01";
            rb01.UseVisualStyleBackColor = true;
            rb01.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb02.Font = new Font("Segoe UI", 8F);
            rb02.Location = new Point(50, 2);
            rb02.Name = "rb02";
            rb02.Size = new Size(46, 20);
            rb02.TabIndex = 1;
            rb02.Tag = 2;
            rb02.Text = "02";
            rb02.UseVisualStyleBackColor = true;
            rb02.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb03.Font = new Font("Segoe UI", 8F);
            rb03.Location = new Point(100, 2);
            rb03.Name = "rb03";
            rb03.Size = new Size(46, 20);
            rb03.TabIndex = 2;
            rb03.Tag = 3;
            rb03.Text = "03";
            rb03.UseVisualStyleBackColor = true;
            rb03.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb04.Font = new Font("Segoe UI", 8F);
            rb04.Location = new Point(150, 2);
            rb04.Name = "rb04";
            rb04.Size = new Size(46, 20);
            rb04.TabIndex = 3;
            rb04.Tag = 4;
            rb04.Text = "04";
            rb04.UseVisualStyleBackColor = true;
            rb04.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb05.Font = new Font("Segoe UI", 8F);
            rb05.Location = new Point(200, 2);
            rb05.Name = "rb05";
            rb05.Size = new Size(46, 20);
            rb05.TabIndex = 4;
            rb05.Tag = 5;
            rb05.Text = "05";
            rb05.UseVisualStyleBackColor = true;
            rb05.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb06.Font = new Font("Segoe UI", 8F);
            rb06.Location = new Point(0, 24);
            rb06.Name = "rb06";
            rb06.Size = new Size(46, 20);
            rb06.TabIndex = 5;
            rb06.Tag = 6;
            rb06.Text = "06";
            rb06.UseVisualStyleBackColor = true;
            rb06.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb07.Font = new Font("Segoe UI", 8F);
            rb07.Location = new Point(50, 24);
            rb07.Name = "rb07";
            rb07.Size = new Size(46, 20);
            rb07.TabIndex = 6;
            rb07.Tag = 7;
            rb07.Text = "07";
            rb07.UseVisualStyleBackColor = true;
            rb07.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb08.Font = new Font("Segoe UI", 8F);
            rb08.Location = new Point(100, 24);
            rb08.Name = "rb08";
            rb08.Size = new Size(46, 20);
            rb08.TabIndex = 7;
            rb08.Tag = 8;
            rb08.Text = "08";
            rb08.UseVisualStyleBackColor = true;
            rb08.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb09.Font = new Font("Segoe UI", 8F);
            rb09.Location = new Point(150, 24);
            rb09.Name = "rb09";
            rb09.Size = new Size(46, 20);
            rb09.TabIndex = 8;
            rb09.Tag = 9;
            rb09.Text = "09";
            rb09.UseVisualStyleBackColor = true;
            rb09.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            rb10.Font = new Font("Segoe UI", 8F);
            rb10.Location = new Point(200, 24);
            rb10.Name = "rb10";
            rb10.Size = new Size(46, 20);
            rb10.TabIndex = 9;
            rb10.Tag = 10;
            rb10.Text = "10";
            rb10.UseVisualStyleBackColor = true;
            rb10.CheckedChanged += new System.EventHandler(RadioSELDARIO_CheckedChanged);

            // 
            // txtSELDARIO
            //
            txtSELDARIO.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            txtSELDARIO.BackColor = System.Drawing.Color.Black;
            txtSELDARIO.Font = new System.Drawing.Font("Segoe UI", 8F, System.Drawing.FontStyle.Regular);
            txtSELDARIO.ForeColor = System.Drawing.Color.Silver;
            txtSELDARIO.Location = new System.Drawing.Point(6, 72);
            txtSELDARIO.Multiline = true;
            txtSELDARIO.Name = "txtSELDARIO";
            txtSELDARIO.ReadOnly = true;
            txtSELDARIO.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            txtSELDARIO.Size = new System.Drawing.Size(321, 382);
            txtSELDARIO.TabIndex = 1;

            // 
            // btnClearSELDARIO
            // 
            btnClearSELDARIO.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            btnClearSELDARIO.Font = new System.Drawing.Font("Segoe UI", 8F, System.Drawing.FontStyle.Regular);
            btnClearSELDARIO.Location = new System.Drawing.Point(6, 460);
            btnClearSELDARIO.Name = "btnClearSELDARIO";
            btnClearSELDARIO.Size = new System.Drawing.Size(321, 24);
            btnClearSELDARIO.TabIndex = 2;
            btnClearSELDARIO.Text = "Clear";
            btnClearSELDARIO.UseVisualStyleBackColor = true;
            btnClearSELDARIO.Click += new System.EventHandler(btnClearSELDARIO_Click);

            // 
            // MainForm
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(1135, 532);
            Controls.Add(tableMain);
            Controls.Add(panelTop);
            Font = new System.Drawing.Font("Segoe UI", 8.5F, System.Drawing.FontStyle.Regular);
            Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath);
            MinimumSize = new System.Drawing.Size(900, 400);
            Name = "MainForm";
            Text = "JALNOLIO LiveLog";
            panelTop.ResumeLayout(false);
            tableMain.ResumeLayout(false);
            grpService.ResumeLayout(false);
            grpService.PerformLayout();
            grpOnboarding.ResumeLayout(false);
            grpOnboarding.PerformLayout();
            grpSELDARIO.ResumeLayout(false);
            grpSELDARIO.PerformLayout();
            panelSELDARIO.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
