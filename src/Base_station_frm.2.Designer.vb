Partial Class Base_station_frm
    Inherits System.Windows.Forms.Form

    Friend WithEvents load_st_box As CheckBox
    Friend WithEvents calculated_cs As Label
    Friend WithEvents coord_label_base_station As Label
    Friend WithEvents enter_base_coords_chk As CheckBox
    Friend WithEvents DMS As RadioButton
    Friend WithEvents dd As RadioButton
    Friend WithEvents Label60 As Label
    Friend WithEvents TextBox5 As TextBox
    Friend WithEvents BaseLog As TextBox
    Friend WithEvents TextBox6 As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents TextBox3 As TextBox
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents TextBox4 As TextBox
    Friend WithEvents Height_label As Label
    Friend WithEvents OpenBase As RoundedButton
    Friend WithEvents coords_label As Label
    Friend WithEvents rnx_hdr_projected As CheckBox
    Friend WithEvents E_cs As TextBox
    Friend WithEvents N_cs As TextBox
    Friend WithEvents PictureBox5 As PictureBox
    Friend WithEvents Label7 As Label
    Friend WithEvents BaseHeight As TextBox
    Friend WithEvents H_cs As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents OpenFileDialog2 As OpenFileDialog
    Friend WithEvents base_info As PictureBox
    Friend WithEvents single_radio As RadioButton
    Friend WithEvents rinex_radio As RadioButton
    Friend WithEvents set_prjs_btn As RoundedButton
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents network_radio As RadioButton
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents base_panel As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents apc_text As TextBox
    Friend WithEvents ant_type As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents base_station_cs_change_button As RoundedButton
    Friend WithEvents TabPage6 As TabPage
    Friend WithEvents ubx2rnx As RoundedButton
    Friend WithEvents Button1 As RoundedButton
    Friend WithEvents TabPage5 As TabPage
    Friend WithEvents Label16 As Label
    Friend WithEvents j_rembox As CheckBox
    Friend WithEvents Label12 As Label
    Friend WithEvents juser_txt As TextBox
    Friend WithEvents jpass_txt As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents get_vrs_btn As RoundedButton
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents net_box As GroupBox
    Friend WithEvents sign_up As LinkLabel
    Friend WithEvents remem_chk As CheckBox
    Friend WithEvents Label6 As Label
    Friend WithEvents net_usr As TextBox
    Friend WithEvents Label5 As Label


End Class
