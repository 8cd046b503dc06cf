<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="NewAppointment.aspx.vb" Inherits="AppointmentBookingPage" %>

<script src="lib/jquery.min.js" type="text/javascript"></script>
<script src="lib/jquery-ui.min.js" type="text/javascript"></script>
<link href="lib/jquery-ui.min.css" rel="stylesheet" type="text/css" />
<script type="text/javascript" language="javascript" src="../Physiotherapy/js/AppointmentList_Old.js"></script>
<link href="../Physiotherapy/Css/style.css" rel="stylesheet" type="text/css" />
<script src="js/NewAppointment.js?ReleaseNo=20454" type="text/javascript"></script>
<style>
    .duplicate {
        background-color: #00CC00 !important;
    }

    .warning {
        background-color: #562743 !important;
    }

    .childDiv-width.sggd {
        width: 120px !important;
    }
</style>
<form id="NewAppointment" name="NewAppointment" runat="server">
        <asp:ScriptManager ID="ScriptManager2" runat="server" AsyncPostBackTimeout="360000">
        </asp:ScriptManager>
        <div id="AppLeftDiv" class="LGBorder" style="box-shadow:none; color:black; width:80%; box-sizing:border-box; height:99%;padding:1px;top:2px;padding: 1px;top: 4px;left: 2px;">
            <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                <ContentTemplate>
                    <div id="AppSearch" runat="server">
                        <input type="text" id="txtSearchPatientID" runat="server" name="txtPatientID" onkeypress="return ValidAlphabet(event);"
                            maxlength="10" placeholder="PatientID" class="AppSearchText EnableSelection" style="width: 20%" />
                        <input type="text" id="txtSearchMobile" runat="server" name="txtSearchMobile" onkeypress="return numPlusOnly(event);"
                            maxlength="25" title="Give Mobile" placeholder="Mobile" class="AppSearchText" style="width: 20%" />
                        
                        
                        <input type="text" id="txtSearchFullName" runat="server" onkeypress="return ValidAlphabet(event);"
                            maxlength="40" placeholder="Patient Name" class="AppSearchText" style="width: 30%;
                            margin-top: 3px;" />
                        <input type="text" id="txtSearchGender" runat="server" onkeypress="return ValidAlphabet(event);"
                            placeholder="M/F" class="AppSearchText" maxlength="1" style="width: 5%; margin-top: 3px;
                            text-transform: uppercase;" />
                        <br />
                        <input type="text" id="txtSearchDOB" runat="server" maxlength="10" placeholder="DOB [dd/mm/yyyy]"
                            class="AppSearchText" style="width: 20%; margin-top: 3px;" />
                        <input type="text" id="txtSearchEmail" runat="server" placeholder="Email" class="AppSearchText"
                            maxlength="70" style="width: 20%; margin-top: 3px;" />
                        <input type="text" id="txtSearchNationality" runat="server" onkeypress="return alphabetOnly(event);"
                            maxlength="20" placeholder="Nationality" class="AppSearchText" style="width: 30%;
                            margin-top: 3px;" />
                        <button type="submit" id="btnSearch" runat="server" accesskey="r" class="NewButton" style="float: right;
                            margin-top: -31px; width:100px; height: 30px">
                            Search[Alt+R]</button>
                        <button type="button" id="btnClear" runat="server" accesskey="c" class="NewButton" style="right: 10px;
                            position: absolute; padding: 2px 10px 2px 10px; width: 100px; height: 30px; margin-top: 1px;">
                            Clear[Alt+C]
                             <button type="button" id="grdclick" runat="server" accesskey="r" class="NewButton" style="float: left;
                            margin-top: -31px; width:100px;left:30%; display:none;">
                            click</button>
                        </button>
                    </div>
                   

                </ContentTemplate>
            </asp:UpdatePanel>
            <asp:UpdateProgress ID="divLoadMessage" runat="server">
                <ProgressTemplate>
                    <div class="divNormalMessage">
                        Processing.. Please Wait...</div>
                </ProgressTemplate>
            </asp:UpdateProgress>
            <div id="divMessage" class="divNormalMessage" style="display: none; width:94%;">
            </div>
            <div id="divPatientMessage" style="display: none;">
                <div id="divPMessage"></div>
                <button type="button" id="btnMsgOK">OK</button>
                <button type="button" id="btnMsgClose">Close</button>
            </div>
            <asp:UpdatePanel ID="UpdatePanel2" runat="server">
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btnSearch" EventName="ServerClick" />
                    <asp:AsyncPostBackTrigger ControlID="btnClear" EventName="ServerClick" />
                </Triggers>
                <ContentTemplate>
                    <div id="SearchListDiv" runat="server" style="display: none">
                        <div id="divPatientGrid" style="overflow: auto; width: 100%; height: 405px; padding: 0px">
                              <input type="hidden" id="hidptno" runat="server" />
                            <asp:GridView ID="grdPatients" runat="server" CssClass="grdDetails"
                                AutoGenerateColumns="false" BorderStyle="none" CellSpacing="1" AllowPaging="true"
                                PageSize="10">
                                <AlternatingRowStyle CssClass="grdAltItemStyle DocRow" />
                                <RowStyle CssClass="" />
                                <HeaderStyle CssClass="grdHeader" />
                                <PagerSettings Mode="NumericFirstLast" FirstPageText="First" NextPageText="Next"
                                    PreviousPageText="Prev." LastPageText="Last" />
                                <PagerStyle CssClass="pgr" />
                                <Columns>
                                    <asp:TemplateField ItemStyle-HorizontalAlign="Right"
                                        HeaderStyle-Width="12px">
                                        <ItemTemplate>
                                            <asp:ImageButton ID="imgEdit" runat="server" ImageUrl="../img/Select.png" CssClass="imgEdit"
                                                Height="12px" Width="12px" Style="border: none; display:none;" CommandName="SelectItem"
                                                data-Ptno='<%# DataBinder.Eval(Container, "DataItem.PtNo") %>' CommandArgument='<%# DataBinder.Eval(Container, "DataItem.PtNo") %>' ToolTip="Select" />
                                        </ItemTemplate>
                                    </asp:TemplateField>
                                    
                                    <asp:BoundField DataField="PtNo" HeaderText="Patient ID" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left" ItemStyle-CssClass="EnableSelection">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="PtFullName" HeaderText="Name" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left" ItemStyle-Wrap="true">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="PtGender" HeaderText="Gender" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="PtAge" HeaderText="Age" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-Wrap="false" ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="PtMobile" HeaderText="Mobile No" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="PtEmail" HeaderText="Email" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="PtNationality" HeaderText="Nationality" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                </Columns>
                            </asp:GridView>
                        </div>
                    </div>
                    <div id="AppContentDiv" runat="server" style="height:344px;">
                        <p>
                            &nbsp;</p>
                        <h1 class="AppStatus EnableSelection" id="lblPatientID" runat="server" visible="false" style="margin-top:-14px;width:98.8%;margin-left:0px;background-color:rgb(221,221,221);color:black;">
                        </h1>
                        <asp:DropDownList runat="server" ID="cmbSalutation" name="cmbSalutation" size="1"
                            CssClass="Mandatory">
                        </asp:DropDownList>
                                                <label id="lblPatientType" runat="server" title="Patient Type" style="
                                                    font-size: 14px; font-weight: bold; text-align: right;"></label>
                            <input type="text" id="txtFirstName" runat="server" onkeypress="return ValidAlphabet(event);" placeholder="Patient Name"
                                maxlength="40" class="AppSearchText Mandatory" style="width: 90%" />
                            <input type="text" id="txtMobile" runat="server" onkeypress="return numPlusOnly(event);" placeholder="Mobile"
                                maxlength="25" class="AppSearchText Mandatory" style="width: 90%" />
                            <input type="text" id="txtEmail" runat="server" onkeypress="return ValidAlphabet(event);" maxlength="70"
                                placeholder="E-mail" class="AppSearchText" style="width: 90%" />
                                            </td>
                                        </tr>
                                        <tr>
                                            <td nowrap>
                                                <input type="checkbox" id="chkreference" runat="server" onclick="ChangeDisable(this);" />
                    <div class="Careof" style="padding: 4px 5px">
                        <span>Care Of</span><br />
                        <div style="position: relative; display: block; width: 100%;">
                            <asp:DropDownList ID="cmbRefDoctor" runat="server" Style=" font-weight: bold; width: 92%;"
                                name="cmbRefDoctor" size="1" disabled="disabled">
                            </asp:DropDownList>
                        </div>
                        <div style="position: relative; display: block; width: 100%;">
                            <asp:DropDownList ID="cmbRefHospital" runat="server" Style=" font-weight: bold; width: 92%;"
                                name="cmbRefHospital" size="1" disabled="disabled">
                            </asp:DropDownList>
                        </div>
                    </div>
                    <div style="padding: 4px 5px">
                        <div style="position: relative; display: block; float: left; width: 100%; height: 30px">
                            <label>
                                Confirm</label>
                            <input type="checkbox" id="chkConfirm" runat="server" onclick="ShowRemarksPopup(this);" />
                         
                        </div>
                        <textarea rows="3" style="width: 92%; resize: none;" id="txtconfirmationremarks" runat="server" class="AppSearchText"
                            onkeypress="return ValidAlphabet(event);" maxlength="80" placeholder=""></textarea>
                    </div>
                    <div style="padding: 4px 5px">
                        <span>Customer Details</span><br />
                        <ul style="padding: 0; margin: 0; width: 100%; text-align: center;">
                            <li>
                                <input type="text" id="txtDOB" runat="server" maxlength="10" placeholder="DD/MM/YYYY" class="NewText Mandatory "
                                    readonly="readonly" style="width:78px;" />
                            </li>
                            <li style="padding: 0">
                                <input type="text" id="txtAgeYears" runat="server" onkeypress="return NumbersOnly(event);" class="AppSearchText"
                                    maxlength="3" placeholder="YY" autocomplete="off" readonly="readonly" style="width: 25px; padding-left: 3px;" />
                                <input type="text" id="txtAgeMonths" runat="server" onkeypress="return NumbersOnly(event);" class="AppSearchText"
                                    maxlength="2" placeholder="MM" autocomplete="off" readonly="readonly" style="width: 25px; padding-left: 3px;" />
                                <input type="text" id="txtAgeDays" runat="server" onkeypress="return NumbersOnly(event);" class="AppSearchText"
                                    maxlength="2" placeholder="DD" autocomplete="off" readonly="readonly" style="width: 25px; padding-left: 3px;" />
                            </li>
                        </ul>
                        <div style="position: relative; display: block; float: left; width: 100%; height: 30px">
                            <label>
                                Gender</label>
                            <asp:DropDownList ID="DdlGender" runat="server" Width="25%">
                                <asp:ListItem Text="--Select--"></asp:ListItem>
                                <asp:ListItem Text="Male" Value="M"></asp:ListItem>
                                <asp:ListItem Text="Female" Value="F"></asp:ListItem>
                                <asp:ListItem Text="Transgender" Value="T"></asp:ListItem>
                                <asp:ListItem Text="Other" Value="O"></asp:ListItem>
                            </asp:DropDownList>
                           
                        </div>
                    </div>
                    <div style="padding: 4px 5px">
                        <span>Address</span>
                        <div style="width: 100%; float: left; display: block">
                            <textarea rows="3" style="width: 90%" id="txtAddress" runat="server" class="AppSearchText" onkeypress="return ValidAlphabet(event);"
                                maxlength="80" placeholder=""></textarea>
                        </div>
                    </div>
                    <div style="padding: 4px 5px">
                        <span>Remarks</span>
                        <div style="width: 100%; float: left; display: block">
                            <textarea rows="2" style="width: 90%; resize: none;" id="txtRemarks" runat="server" class="AppSearchText"
                                onkeypress="return ValidAlphabet(event);" maxlength="75" placeholder=""></textarea>
                        </div>
                       
                    </div>
                                    <input type="hidden" id="txtPatientId" runat="server" />
                                    <input type="hidden" id="txtArrived" runat="server" />
                                    <input type="hidden" id="hdnMode" runat="server" />
                                 
                                </td>
                            </tr>
                        </table>
                    </div>
                    <div style="padding: 4px 5px">
                                    <button type="submit" id="btnSaveAppointment" runat="server" accesskey="s" class="NewButton" style="float: none;left:-2px; width:100px;">
                                        Save[Alt+S]</button>
                                    <asp:HiddenField ID="HdnisMultiDevice" runat="server" Value="false" />
                                    <asp:Button ID="btnEdit" runat="server" Text="Edit[Alt+E]" AccessKey="E" ToolTip="Edit Items"
                        Style="font-weight: bold; text-align: center;
                        margin-left: 1%; width: 100px; height: 30px; " class="NewButton"
                                        type="button" />
                    </div>
                    
                    <div id="AppHistoryDiv" runat="server" style="width: 98%; height: 114px; padding: 5px;" visible="false">
                        <span style="clear:both; display:block; text-align:center;">
                            <b />
                        </span>
                        <div>
                            <asp:GridView ID="AppHistoryGrid" runat="server" CssClass="CommonTable"
                                Width="100%" AutoGenerateColumns="false" BorderStyle="none" CellSpacing="1" AllowPaging="false"
                                PageSize="10">
                                <AlternatingRowStyle CssClass="grdAltItemStyle DocRow" />
                                <RowStyle CssClass="grdItemStyle DocRow" />
                                <HeaderStyle CssClass="grdHeader" />
                                <PagerSettings Mode="NumericFirstLast" FirstPageText="First" NextPageText="Next"
                                    PreviousPageText="Prev." LastPageText="Last" />
                                <PagerStyle CssClass="pgr" />
                                <Columns>
                                    <asp:BoundField DataField="PTD_DATETIME" HeaderText="Appointment Date" DataFormatString="{0:dd/MM/yyyy hh:mm:ss tt}"
                                        HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="DOC_NAME" HeaderText="Machine Name" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="STATUS" HeaderText="Current Status" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="val" HeaderText="ReturnValue" HeaderStyle-HorizontalAlign="Left"
                                        ItemStyle-HorizontalAlign="Left" Visible="False">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                    <asp:BoundField DataField="AppStatus" HeaderText="Status" HeaderStyle-HorizontalAlign="Left"
                                        ControlStyle-CssClass="appst" ItemStyle-HorizontalAlign="Left">
                                        <HeaderStyle HorizontalAlign="Left" />
                                        <ControlStyle CssClass="appst" />
                                        <ItemStyle HorizontalAlign="Left" />
                                    </asp:BoundField>
                                </Columns>
                            </asp:GridView>
                        </div>
                    </div>
                    
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>
        <input type="hidden" id="hidmonthage" runat="server" />
        <input type="hidden" id="hiddayage" runat="server" />
        <input type="hidden" id="hidyearage" runat="server" />
        <input type="hidden" id="hiddob" runat="server" />
        <input type="hidden" id="hidSex" runat="server" />
        <input type="hidden" id="hidoldtotime" runat="server" />
        <div id="AppRightDiv" runat="server" style="height:96.6%;width:17%;box-shadow:none;top:3px;">
            <h1 class="AppStatus" style="margin-top: -5px;  width:100%;background-color:rgb(221,221,221); color:black;">
                Slot Details</h1>
            <h1 class="Label">
                Appointment on</h1>
            <h1 id="lblAppDate" runat="server" class="SmallValues">
                18 Feb 2013</h1>
            <h1 id="lblAppStartTimeCaption" runat="server" class="Label">
                Start on
            </h1>
            <h1 id="lblAppStartTime" runat="server" class="SmallValues">
                09:30</h1>
            <h1 id="lblAppEndTimeCaption" runat="server" class="Label">
                End at</h1>
            <asp:UpdatePanel ID="UpdatePanel3" runat="server">
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="cmbSlotTimeTo" EventName="SelectedIndexChanged" />
                </Triggers>
                <ContentTemplate>
                    <asp:DropDownList ID="cmbSlotTimeTo" runat="server" Style="margin-left: 10px; margin-top: 1px;  font-weight: bold"
                        name="cmbSlotTimeTo" size="1" AutoPostBack="true">
                    </asp:DropDownList>
                    <h1 class="Label">
                        Doctor</h1>
                    <asp:DropDownList ID="cmbDoctor" runat="server" Style="margin-left: 10px; margin-top: 1px; font-weight: bold;
                        width: 90%;" name="cmbDoctor" size="1" AutoPostBack="true">
                    </asp:DropDownList>
                    <h1 class="Label">
                        Procedure</h1>
                    <asp:DropDownList ID="cmbProcedure" runat="server" Style="margin-left: 10px; margin-top: 1px;font-weight: bold;
                        width: 90%;" name="cmbProcedure" size="1" AutoPostBack="true" CssClass="Mandatory">
                    </asp:DropDownList>
                    <h1 id="lblStotDurCaption" runat="server" class="Label">
                        Slot Duration</h1>
                    <h1 id="lblAppDuration" runat="server" class="SmallValues">
                        (15 Mintues)</h1>
                    <h1 class="Label">
                        Appointment for</h1>
                    <h1 id="lblMachineName" runat="server" class="SmallValues">
                        Machine Name</h1>
                    <h1 id="lblMachineType" runat="server" class="SmallValues">
                        MachineType</h1>
                    <h1 id="lblAE" runat="server" class="SmallValues" visible="false">
                    </h1>
                    <input type="hidden" id="hdnMachineCode" runat="server" value="" />
                    <input type="hidden" id="hdnEqTypeCode" runat="server" value="" />
                </ContentTemplate>
            </asp:UpdatePanel>
          
        </div>
        
</form>
