namespace solviTra.ESignature
{
    partial class frmSignature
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSignature));
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.cmbDevice = new System.Windows.Forms.ComboBox();
            this.cmbCertificate = new System.Windows.Forms.ComboBox();
            this.lblDevice = new System.Windows.Forms.Label();
            this.lblCertificate = new System.Windows.Forms.Label();
            this.lbldisclaimerMesaji = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.btnSign = new RadiusButton();
            this.btnZero = new RadiusButton();
            this.btnClear = new RadiusButton();
            this.btnNine = new RadiusButton();
            this.btnEight = new RadiusButton();
            this.btnSeven = new RadiusButton();
            this.btnSix = new RadiusButton();
            this.btnFive = new RadiusButton();
            this.btnFour = new RadiusButton();
            this.btnThree = new RadiusButton();
            this.btnTwo = new RadiusButton();
            this.btnOne = new RadiusButton();
            this.button1 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // txtPassword
            // 
            this.txtPassword.BackColor = System.Drawing.Color.WhiteSmoke;
            this.txtPassword.Font = new System.Drawing.Font("Microsoft Sans Serif", 22F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.txtPassword.HideSelection = false;
            this.txtPassword.Location = new System.Drawing.Point(36, 146);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(297, 41);
            this.txtPassword.TabIndex = 0;
            this.txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.txtPassword.UseSystemPasswordChar = true;
            this.txtPassword.Enter += new System.EventHandler(this.txtPassword_Enter);
            this.txtPassword.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtPassword_KeyPress);
            // 
            // cmbDevice
            // 
            this.cmbDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDevice.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.cmbDevice.FormattingEnabled = true;
            this.cmbDevice.Location = new System.Drawing.Point(12, 46);
            this.cmbDevice.Name = "cmbDevice";
            this.cmbDevice.Size = new System.Drawing.Size(336, 24);
            this.cmbDevice.TabIndex = 12;
            this.cmbDevice.SelectedIndexChanged += new System.EventHandler(this.cmbDevice_SelectedIndexChanged);
            // 
            // cmbCertificate
            // 
            this.cmbCertificate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbCertificate.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.cmbCertificate.FormattingEnabled = true;
            this.cmbCertificate.Location = new System.Drawing.Point(12, 101);
            this.cmbCertificate.Name = "cmbCertificate";
            this.cmbCertificate.Size = new System.Drawing.Size(336, 24);
            this.cmbCertificate.TabIndex = 13;
            // 
            // lblDevice
            // 
            this.lblDevice.AutoSize = true;
            this.lblDevice.BackColor = System.Drawing.Color.Transparent;
            this.lblDevice.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.lblDevice.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.lblDevice.Location = new System.Drawing.Point(7, 23);
            this.lblDevice.Name = "lblDevice";
            this.lblDevice.Size = new System.Drawing.Size(93, 20);
            this.lblDevice.TabIndex = 14;
            this.lblDevice.Text = "Cihaz Bilgisi";
            // 
            // lblCertificate
            // 
            this.lblCertificate.AutoSize = true;
            this.lblCertificate.BackColor = System.Drawing.Color.Transparent;
            this.lblCertificate.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.lblCertificate.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.lblCertificate.Location = new System.Drawing.Point(7, 78);
            this.lblCertificate.Name = "lblCertificate";
            this.lblCertificate.Size = new System.Drawing.Size(67, 20);
            this.lblCertificate.TabIndex = 15;
            this.lblCertificate.Text = "Sertifika";
            // 
            // lbldisclaimerMesaji
            // 
            this.lbldisclaimerMesaji.AutoSize = true;
            this.lbldisclaimerMesaji.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.lbldisclaimerMesaji.ForeColor = System.Drawing.Color.Firebrick;
            this.lbldisclaimerMesaji.Location = new System.Drawing.Point(9, 466);
            this.lbldisclaimerMesaji.MaximumSize = new System.Drawing.Size(355, 0);
            this.lbldisclaimerMesaji.Name = "lbldisclaimerMesaji";
            this.lbldisclaimerMesaji.Size = new System.Drawing.Size(0, 12);
            this.lbldisclaimerMesaji.TabIndex = 16;
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackColor = System.Drawing.Color.Transparent;
            this.pictureBox1.Image = global::solviTra.ESignature.Properties.Resources.reload;
            this.pictureBox1.Location = new System.Drawing.Point(352, 48);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(16, 19);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 17;
            this.pictureBox1.TabStop = false;
            this.pictureBox1.Click += new System.EventHandler(this.pictureBox1_Click);
            // 
            // btnSign
            // 
            this.btnSign.BackColor = System.Drawing.Color.Transparent;
            this.btnSign.BorderColor = System.Drawing.Color.White;
            this.btnSign.ButtonColor = System.Drawing.Color.Silver;
            this.btnSign.FlatAppearance.BorderColor = System.Drawing.Color.WhiteSmoke;
            this.btnSign.FlatAppearance.BorderSize = 0;
            this.btnSign.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnSign.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnSign.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSign.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnSign.Location = new System.Drawing.Point(242, 396);
            this.btnSign.Name = "btnSign";
            this.btnSign.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnSign.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnSign.OnHoverTextColor = System.Drawing.Color.White;
            this.btnSign.Size = new System.Drawing.Size(57, 54);
            this.btnSign.TabIndex = 11;
            this.btnSign.Text = "İmzala";
            this.btnSign.TextColor = System.Drawing.SystemColors.Highlight;
            this.btnSign.UseVisualStyleBackColor = false;
            this.btnSign.Click += new System.EventHandler(this.btnSign_Click);
            // 
            // btnZero
            // 
            this.btnZero.BackColor = System.Drawing.Color.Transparent;
            this.btnZero.BorderColor = System.Drawing.Color.White;
            this.btnZero.ButtonColor = System.Drawing.Color.Silver;
            this.btnZero.FlatAppearance.BorderSize = 0;
            this.btnZero.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnZero.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnZero.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnZero.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnZero.Location = new System.Drawing.Point(156, 396);
            this.btnZero.Name = "btnZero";
            this.btnZero.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnZero.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnZero.OnHoverTextColor = System.Drawing.Color.White;
            this.btnZero.Size = new System.Drawing.Size(57, 54);
            this.btnZero.TabIndex = 10;
            this.btnZero.Text = "0";
            this.btnZero.TextColor = System.Drawing.Color.Black;
            this.btnZero.UseVisualStyleBackColor = false;
            this.btnZero.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnClear
            // 
            this.btnClear.BackColor = System.Drawing.Color.Transparent;
            this.btnClear.BorderColor = System.Drawing.Color.White;
            this.btnClear.ButtonColor = System.Drawing.Color.Silver;
            this.btnClear.FlatAppearance.BorderSize = 0;
            this.btnClear.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnClear.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClear.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnClear.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnClear.Location = new System.Drawing.Point(70, 396);
            this.btnClear.Name = "btnClear";
            this.btnClear.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnClear.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnClear.OnHoverTextColor = System.Drawing.Color.White;
            this.btnClear.Size = new System.Drawing.Size(57, 54);
            this.btnClear.TabIndex = 9;
            this.btnClear.Text = "Temizle";
            this.btnClear.TextColor = System.Drawing.Color.Red;
            this.btnClear.UseVisualStyleBackColor = false;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // btnNine
            // 
            this.btnNine.BackColor = System.Drawing.Color.Transparent;
            this.btnNine.BorderColor = System.Drawing.Color.White;
            this.btnNine.ButtonColor = System.Drawing.Color.Silver;
            this.btnNine.FlatAppearance.BorderSize = 0;
            this.btnNine.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNine.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnNine.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNine.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnNine.Location = new System.Drawing.Point(242, 336);
            this.btnNine.Name = "btnNine";
            this.btnNine.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnNine.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnNine.OnHoverTextColor = System.Drawing.Color.White;
            this.btnNine.Size = new System.Drawing.Size(57, 54);
            this.btnNine.TabIndex = 8;
            this.btnNine.Text = "9";
            this.btnNine.TextColor = System.Drawing.Color.Black;
            this.btnNine.UseVisualStyleBackColor = false;
            this.btnNine.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnEight
            // 
            this.btnEight.BackColor = System.Drawing.Color.Transparent;
            this.btnEight.BorderColor = System.Drawing.Color.White;
            this.btnEight.ButtonColor = System.Drawing.Color.Silver;
            this.btnEight.FlatAppearance.BorderSize = 0;
            this.btnEight.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnEight.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnEight.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnEight.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnEight.Location = new System.Drawing.Point(156, 336);
            this.btnEight.Name = "btnEight";
            this.btnEight.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnEight.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnEight.OnHoverTextColor = System.Drawing.Color.White;
            this.btnEight.Size = new System.Drawing.Size(57, 54);
            this.btnEight.TabIndex = 7;
            this.btnEight.Text = "8";
            this.btnEight.TextColor = System.Drawing.Color.Black;
            this.btnEight.UseVisualStyleBackColor = false;
            this.btnEight.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnSeven
            // 
            this.btnSeven.BackColor = System.Drawing.Color.Transparent;
            this.btnSeven.BorderColor = System.Drawing.Color.White;
            this.btnSeven.ButtonColor = System.Drawing.Color.Silver;
            this.btnSeven.FlatAppearance.BorderSize = 0;
            this.btnSeven.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnSeven.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnSeven.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSeven.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnSeven.Location = new System.Drawing.Point(70, 336);
            this.btnSeven.Name = "btnSeven";
            this.btnSeven.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnSeven.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnSeven.OnHoverTextColor = System.Drawing.Color.White;
            this.btnSeven.Size = new System.Drawing.Size(57, 54);
            this.btnSeven.TabIndex = 6;
            this.btnSeven.Text = "7";
            this.btnSeven.TextColor = System.Drawing.Color.Black;
            this.btnSeven.UseVisualStyleBackColor = false;
            this.btnSeven.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnSix
            // 
            this.btnSix.BackColor = System.Drawing.Color.Transparent;
            this.btnSix.BorderColor = System.Drawing.Color.White;
            this.btnSix.ButtonColor = System.Drawing.Color.Silver;
            this.btnSix.FlatAppearance.BorderSize = 0;
            this.btnSix.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnSix.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnSix.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSix.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnSix.Location = new System.Drawing.Point(240, 276);
            this.btnSix.Name = "btnSix";
            this.btnSix.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnSix.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnSix.OnHoverTextColor = System.Drawing.Color.White;
            this.btnSix.Size = new System.Drawing.Size(57, 54);
            this.btnSix.TabIndex = 5;
            this.btnSix.Text = "6";
            this.btnSix.TextColor = System.Drawing.Color.Black;
            this.btnSix.UseVisualStyleBackColor = false;
            this.btnSix.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnFive
            // 
            this.btnFive.BackColor = System.Drawing.Color.Transparent;
            this.btnFive.BorderColor = System.Drawing.Color.White;
            this.btnFive.ButtonColor = System.Drawing.Color.Silver;
            this.btnFive.FlatAppearance.BorderSize = 0;
            this.btnFive.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnFive.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnFive.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFive.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnFive.Location = new System.Drawing.Point(156, 276);
            this.btnFive.Name = "btnFive";
            this.btnFive.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnFive.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnFive.OnHoverTextColor = System.Drawing.Color.White;
            this.btnFive.Size = new System.Drawing.Size(57, 54);
            this.btnFive.TabIndex = 4;
            this.btnFive.Text = "5";
            this.btnFive.TextColor = System.Drawing.Color.Black;
            this.btnFive.UseVisualStyleBackColor = false;
            this.btnFive.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnFour
            // 
            this.btnFour.BackColor = System.Drawing.Color.Transparent;
            this.btnFour.BorderColor = System.Drawing.Color.White;
            this.btnFour.ButtonColor = System.Drawing.Color.Silver;
            this.btnFour.FlatAppearance.BorderSize = 0;
            this.btnFour.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnFour.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnFour.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFour.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnFour.Location = new System.Drawing.Point(70, 276);
            this.btnFour.Name = "btnFour";
            this.btnFour.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnFour.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnFour.OnHoverTextColor = System.Drawing.Color.White;
            this.btnFour.Size = new System.Drawing.Size(57, 54);
            this.btnFour.TabIndex = 3;
            this.btnFour.Text = "4";
            this.btnFour.TextColor = System.Drawing.Color.Black;
            this.btnFour.UseVisualStyleBackColor = false;
            this.btnFour.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnThree
            // 
            this.btnThree.BackColor = System.Drawing.Color.Transparent;
            this.btnThree.BorderColor = System.Drawing.Color.White;
            this.btnThree.ButtonColor = System.Drawing.Color.Silver;
            this.btnThree.FlatAppearance.BorderSize = 0;
            this.btnThree.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnThree.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnThree.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnThree.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnThree.Location = new System.Drawing.Point(240, 216);
            this.btnThree.Name = "btnThree";
            this.btnThree.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnThree.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnThree.OnHoverTextColor = System.Drawing.Color.White;
            this.btnThree.Size = new System.Drawing.Size(57, 54);
            this.btnThree.TabIndex = 2;
            this.btnThree.Text = "3";
            this.btnThree.TextColor = System.Drawing.Color.Black;
            this.btnThree.UseVisualStyleBackColor = false;
            this.btnThree.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnTwo
            // 
            this.btnTwo.BackColor = System.Drawing.Color.Transparent;
            this.btnTwo.BorderColor = System.Drawing.Color.White;
            this.btnTwo.ButtonColor = System.Drawing.Color.Silver;
            this.btnTwo.FlatAppearance.BorderSize = 0;
            this.btnTwo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnTwo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnTwo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnTwo.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnTwo.Location = new System.Drawing.Point(156, 216);
            this.btnTwo.Name = "btnTwo";
            this.btnTwo.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnTwo.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnTwo.OnHoverTextColor = System.Drawing.Color.White;
            this.btnTwo.Size = new System.Drawing.Size(57, 54);
            this.btnTwo.TabIndex = 1;
            this.btnTwo.Text = "2";
            this.btnTwo.TextColor = System.Drawing.Color.Black;
            this.btnTwo.UseVisualStyleBackColor = false;
            this.btnTwo.Click += new System.EventHandler(this.Button_Click);
            // 
            // btnOne
            // 
            this.btnOne.BackColor = System.Drawing.Color.Transparent;
            this.btnOne.BorderColor = System.Drawing.Color.White;
            this.btnOne.ButtonColor = System.Drawing.Color.Silver;
            this.btnOne.FlatAppearance.BorderSize = 0;
            this.btnOne.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnOne.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnOne.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOne.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(162)));
            this.btnOne.Location = new System.Drawing.Point(70, 216);
            this.btnOne.Name = "btnOne";
            this.btnOne.OnHoverBorderColor = System.Drawing.Color.Silver;
            this.btnOne.OnHoverButtonColor = System.Drawing.Color.DimGray;
            this.btnOne.OnHoverTextColor = System.Drawing.Color.White;
            this.btnOne.Size = new System.Drawing.Size(57, 54);
            this.btnOne.TabIndex = 0;
            this.btnOne.Text = "1";
            this.btnOne.TextColor = System.Drawing.Color.Black;
            this.btnOne.UseVisualStyleBackColor = false;
            this.btnOne.Click += new System.EventHandler(this.Button_Click);
            // 
            // button1
            // 
            this.button1.Image = global::solviTra.ESignature.Properties.Resources.eye;
            this.button1.Location = new System.Drawing.Point(339, 146);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(29, 40);
            this.button1.TabIndex = 18;
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(173, 475);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(0, 13);
            this.label1.TabIndex = 19;
            this.label1.Visible = false;
            // 
            // frmSignature
            // 
            this.AcceptButton = this.btnSign;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.WhiteSmoke;
            this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.ClientSize = new System.Drawing.Size(369, 536);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.lbldisclaimerMesaji);
            this.Controls.Add(this.lblCertificate);
            this.Controls.Add(this.lblDevice);
            this.Controls.Add(this.cmbCertificate);
            this.Controls.Add(this.cmbDevice);
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.btnSign);
            this.Controls.Add(this.btnZero);
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.btnNine);
            this.Controls.Add(this.btnEight);
            this.Controls.Add(this.btnSeven);
            this.Controls.Add(this.btnSix);
            this.Controls.Add(this.btnFive);
            this.Controls.Add(this.btnFour);
            this.Controls.Add(this.btnThree);
            this.Controls.Add(this.btnTwo);
            this.Controls.Add(this.btnOne);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSignature";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Lütfen ";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.frmSignature_Load);
            this.Shown += new System.EventHandler(this.frmSignature_Shown);
            this.Enter += new System.EventHandler(this.btnSign_Click);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private RadiusButton btnOne;
        private RadiusButton btnTwo;
        private RadiusButton btnThree;
        private RadiusButton btnFour;
        private RadiusButton btnFive;
        private RadiusButton btnSix;
        private RadiusButton btnSeven;
        private RadiusButton btnEight;
        private RadiusButton btnNine;
        private RadiusButton btnClear;
        private RadiusButton btnZero;
        private RadiusButton btnSign;
        private System.Windows.Forms.TextBox txtPassword;
        private System.Windows.Forms.ComboBox cmbDevice;
        private System.Windows.Forms.ComboBox cmbCertificate;
        private System.Windows.Forms.Label lblDevice;
        private System.Windows.Forms.Label lblCertificate;
        private System.Windows.Forms.Label lbldisclaimerMesaji;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label1;
    }
}
