<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="InfertilitySemenanalysis.aspx.vb" Inherits="EMR_InfertilitySemenanalysis" %>

<!DOCTYPE HTML>

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../css/NSStyle.css" rel="stylesheet" type="text/css" />
<link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet" type="text/css" />
    <link href="../CSS/jquery.datetimepicker.css" rel="stylesheet" type="text/css" />
    <script src="../node_modules/jquery/dist/jquery.min.js" type="text/javascript"></script>
    <script src="../node_modules/jquery-datetimepicker/build/jquery.datetimepicker.full.min.js" type="text/javascript"></script>
<script type="text/javascript">

    $(document).ready(function () {
                        window.parent.$("#BtnSave").val("FINAL SAVE");
        window.parent.$("#BtnSave").css({ "display": "block" });
    });

    $("#btnPrint").on('click', function () { 
       
        var visitstatus = parent.$('#hdnVisitestatus').val();
        $("#hdnchanged").val("N");
        var opnkey = $("#hdnopnkey").val();
        var VstIpNo
        if ('<%= Request("OPIP")%>' == "OP") {
                          VstIpNo = '<%= Request("VisitNo")%>';
                      }
                      else {
                          VstIpNo = '<%= Request("IpNo")%>';
                      }
                      $("#hdnChanged").val("N");
                      var visitdate = '<%= Request("VisitDate")%>';
                      window.parent.$("#divTreatmentprint").attr("src", '../EMR/PrintPreview.aspx?Page=INFERTILITY&opnkey=' + opnkey + '&Pt_No=' + '<%= Request("pt_no") %>' + '&VisitNo=' + VstIpNo + '&Visitdate=' + visitdate + '&From=MED&DoCode=' + '<%= Request("DoCode") %>' + '&OPIP=' + '<%= Request("OPIP")%>' + '&OPNkey=' + opnkey + "&WithoutHead=Y" + '&Date=' + '<%=DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)%>' + '&Status=' + visitstatus);

    });

   
    function IsExcludedKey(evt) {
        var charCode = (evt.which) ? evt.which : evt.keyCode
        if (charCode == 9 || charCode == 32 || charCode == 37 || charCode == 38 || charCode == 39 || charCode == 40 || charCode == 33 || charCode == 34 || charCode == 17 || charCode == 16 || charCode == 35 || charCode == 36 || charCode == 13 || charCode == 188 || charCode == 192 || charCode == 186 || charCode == 222 || charCode == 190 || charCode == 191 || charCode == 189) {
            return true;
        }
        return false;
    }

    function isNumber(evt) {
        var charCode = (evt.which) ? evt.which : evt.keyCode
        return (charCode >= 48 && charCode <= 57) || IsExcludedKey(evt);
    }

    function resetpage() {
        $(function () {
            $("input[id$='txtfootdate']").datetimepicker({ timepicker: false, format: 'd/m/Y' });
            $("#selmorphology").off("change", resetpage).on("change", resetpage);
            $("#txtmorphoabnormal").toggle($("#selmorphology").val() == "Abnormal");
        });
    }

    function ShowError(title, text) {
        $("#divErrorMessage").text(text);
        ErrorMessage();
    }

    function ShowSuccess() {
        SaveMessage();
    }

    function NextPage() {
        if (window.parent != window && typeof window.parent.NextPage == "function") {
            window.parent.NextPage();
        }
    }

    function SaveMessage() {
        $("#divSaveMessage").animate({
            opacity: "show",
            left: '450',
            width: '300',
            height: '120'
        }, 300);
        $("#divSaveMessage").css("display", "block");

        setTimeout(function () {
            $('#divSaveMessage').animate({
                opacity: "hide"
            }, 5000, function () {
                $('#divSaveMessage').hide();
            }
            );
        }, 5000);
    }

    function ErrorMessage() {
        $("#divErrorMessage").animate({
            left: '450px',
            width: '300px'
        }).fadeIn(1000);
        $("#divErrorMessage").show();
        setTimeout(function () {
            $("#divErrorMessage").hide();
        }, 7000);
    }


    Date.prototype.today = function () {
        return (this.getDate() < 10 ? "0" : "") + this.getDate() + "/" + (((this.getMonth() + 1) < 10) ? "0" : "") + (this.getMonth() + 1) + "/" + this.getFullYear();
    }

 


    function Time() {
        return (this.getHours() < 10 ? "0" : "") + this.getHours() + ":" + (this.getMinutes() < 10 ? "0" : "") + this.getMinutes() + ": " + (this.getSeconds() < 10 ? "0" : "") + this.getSeconds();
    }

</script>
<style type="text/css">
    .dt {
        width: 88%;
        height: 20px;
        padding: 0px 5px;
        border: 1px solid #eee;
        border-right: 1px solid #ccc;
        border-bottom: 1px solid #ccc;
        background: #fcfcfc;
        font-size: 11px;
    }
</style>
</head>
<body>
 
    <form id="infertilitysemen" runat="server">
         <input type="hidden" id="hdnchanged" runat="server" />
        <input type="hidden" id="hdnopnkey" runat="server" />
    <div>
    
       
        <asp:ScriptManager ID="ScriptManager1" runat="server">
        </asp:ScriptManager>
           <div id="divErrorMessage">
        </div>
          <div id="divSaveMessage" style="width: 300px;">
            Data saved successfully</div>
              <asp:UpdateProgress id="divLoadMessage" runat="server">
            <ProgressTemplate>
                <div class="divLoadStatus" style="top:28px">
                    Processing.. Please Wait...</div>
            </ProgressTemplate>
        </asp:UpdateProgress>
        <div id="div_Body" class="LittleBorderTransparent" style="float: left;display:none; width: 99%; height: 120px">
                      <div id="divdetails" class="NewFormSubTitle" style="height:28px">
                        Semen Analysis 
                          <div style="float:right">
                             </div>
                    </div>
                      </div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <Triggers>
                <asp:AsyncPostBackTrigger ControlID="btSave" EventName="Click" />
            </Triggers>
            <ContentTemplate>
              <input type="hidden" id="hdnnew" runat="server" value="Y" />
       <div id="SummaryDiv" style="width: 100%; padding: 0px !important;box-sizing:border-box">
        <table class="HundredPerW"  style="width:100%;">
                <tr >
                    <td style="width:50%">
                        <div id="divhus" runat="server" class="LGBorder  LGShadow" style="width:100%;color:Black;padding-left:0px !important;line-height:12px !important;background-color:rgb(240,240,240)">

                            <table class="HundredPerW" cellpadding="2" cellspacing="2">
                                 <tr>
                                        <td>Husband's Name
                                            <input id="txthusname" runat="server" class="Mandatory" maxlength="40" /></td>
                                    <td>Occupation
                                    <input id="txthusoccupation" runat="server" maxlength="25" /></td>
                                </tr>
                                <tr>
                                    <td style="width:59%">Educational Qualification
                                    <input id="txthusqalification" runat="server" maxlength="25" /></td>
                                    <td>Age
                                    <input id="txthusage" runat="server" maxlength="2" onkeypress="return isNumber(event);" /></td>
                                </tr>
                                </table>

                        </div>

                    </td>
                    <td style="width:50%">
                         <div id="divwife" runat="server" class="LGBorder  LGShadow" style="width:100%;color:Black;padding-left:0px !important;line-height:12px !important;background-color:rgb(240,240,240)">

                             <table class="HundredPerW" cellpadding="2" cellspacing="2">
                                 <tr>
                                     <td>Wife's Name
                                     <input id="txtwifename" runat="server" class="Mandatory" maxlength="40" /></td>
                                     <td>Occupation
                                     <input id="txtwifeoccupation" runat="server" maxlength="25" /></td>
                                 </tr>
                                 <tr>
                                     <td style="width:59%">Educational Qualification
                                     <input id="txtwifequalification" runat="server" maxlength="25" /></td>
                                     <td>Age
                                     <input id="txtwifeage" runat="server" maxlength="2" onkeypress="return isNumber(event);" /></td>
                                 </tr>
                                 </table>

                        </div>
                    </td>
                </tr> 
            </table>
            <table style="width: 100%;">
                <tr>
                    <td style="width:100%">
                        <div id="divsemenanalysis" class="" runat="server" style="">

                         <input type="hidden" id="hdnitemno" runat="server"/>
                        <input type="hidden" id="Hidden1" runat="server"/>
                <input type="hidden" id="hdnMode" runat="server" />
                <input type="hidden" id="HidPrevReqNo" runat="server" />
                <input type="hidden" id="hdnErx" runat="server" />
                    <input type="hidden" id="hdnedit" runat="server" />
                    <input type="hidden" id="hdneditnumber" runat="server" />
                        <asp:Repeater ID="rptranalysis" runat="server">
                                <HeaderTemplate>
                                    <tr class="TableHeader TableHeaderLabel" style="height: 25px;">
                                       <th tyle="width: 2%" >                                          
                                       </th>
                                        <th style="width: 10%"  align="left"  id="hdrGeneric" runat="server" class="generic">
                                                Date
                                            </th>
                                            <th style='width: 10%' align="left">
                                                Volume
                                            </th>
                                            <th style='width: 10%' align="left" NoWrap="true" id="hdrStrength" runat="server">
                                                Viscosity
                                            </th>
                                            <th style='width: 10%' align="left" NoWrap="true" id="hdrDosage" runat="server">
                                                Total sperm count
                                            </th>
                                            <th style='width: 10%' align="left" NoWrap="true" id="hdrUOM" runat="server">
                                                Active motile
                                            </th>
                                            <th style='width: 10%' align="left" id="hdrMultFrequency" runat="server">
                                                Sluggish motile
                                            </th>
                                            <th style='width: 8%' align="left" NoWrap="true" id="hdrFrequency" runat="server">
                                                Dead
                                            </th>
                                            <th style='width: 5%' align="left" NoWrap="true" id="hdrRoute" runat="server">
                                                PUS
                                            </th>
                                            <th style='width: 5%' align="left" NoWrap="true" title="Schedule Start Time" id="hdrschdtime" runat="server">
                                                RBC
                                            </th>
                                            <th style='width: 7%' align="left" id="hdrRemarks" runat="server">
                                                Normal
                                            </th>
                                            <th style='width: 7%' align="left" NoWrap="true" id="hdrPeriod" runat="server">
                                                Abnormal
                                            </th>
                                </HeaderTemplate>
                                <ItemTemplate>
                                    <tr class="TableData TableItem" style="height: 30px;">
                                       <td  width="2%">
                                           <%# Container.DataItem("ISN_SLNO") %>
                                          
                                       </td>
                                        <td  style='width: 10%'>
                                             <%# CDate(Container.DataItem("ISD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) %>
                                        </td>
                                        <td style='width: 10%'>
                                              <%# IIf(Container.DataItem("ISC_VOLUME").ToString() = "", "", Container.DataItem("ISC_VOLUME")) %>
                                        </td>
                                        <td style='width: 10%'>
                                             <%# IIf(Container.DataItem("ISC_VISCOSITY").ToString() = "", "", Container.DataItem("ISC_VISCOSITY")) %>
                                        </td>
                                        <td style='width: 10%'>
                                             <%# IIf(Container.DataItem("ISC_TOTSPERMCNT").ToString() = "", "", Container.DataItem("ISC_TOTSPERMCNT")) %>
                                        </td>
                                        <td style='width: 10%'>
                                             <%# IIf(Container.DataItem("ISN_ACTIVEMOT").ToString() = "", "", Container.DataItem("ISN_ACTIVEMOT")) %>
                                           
                                        </td>
                                        <td style='width: 10%'>
                                              <%# IIf(Container.DataItem("ISN_SLUGGMOT").ToString() = "", "", Container.DataItem("ISN_SLUGGMOT")) %>
                                          
                                        </td>
                                        <td style='width: 8%'>
                                              <%# IIf(Container.DataItem("ISN_DEAD").ToString() = "", "", Container.DataItem("ISN_DEAD")) %>
                                          
                                        </td>
                                        <td style='width: 5%'>
                                            <%# IIf(Container.DataItem("ISC_PUS").ToString() = "", "", Container.DataItem("ISC_PUS")) %>
                                        </td>
                                        <td style='width: 5%'>
                                            <%# IIf(Container.DataItem("ISC_RBC").ToString() = "", "", Container.DataItem("ISC_RBC")) %>
                                        </td>
                                        <td style='width: 7%'>
                                               <%# IIf(Container.DataItem("ISN_NORMAL").ToString() = "", "", Val(Container.DataItem("ISN_NORMAL").ToString())) %>
                                        </td>
                                        <td style='width:7%'>
                                              <%# IIf(Container.DataItem("ISN_ABNORMAL").ToString() = "", "", Val(Container.DataItem("ISN_ABNORMAL").ToString())) %>
                                             <input type="hidden" id="hdnslno" runat="server" value='<%# Container.DataItem("ISN_SLNO") %>' />
                                             <input type="hidden" id="hdndate" runat="server" value='<%# CDate(Container.DataItem("ISD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) %>' />
                                            
                                            <input type="hidden" id="hdnvolume" runat="server" value='<%# Container.DataItem("ISC_VOLUME").ToString() %>' />
                                            <input type="hidden" id="hdnvisosity" runat="server" value='<%# Container.DataItem("ISC_VISCOSITY").ToString %>' />
                                            <input type="hidden" id="hdntotalspermcnt" runat="server" value='<%# Container.DataItem("ISC_TOTSPERMCNT").ToString %>' />
                                            <input type="hidden" id="hdnactivemot" runat="server" value='<%# Container.DataItem("ISN_ACTIVEMOT").ToString %>' />
                                            <input type="hidden" id="hdnslugmot" runat="server" value='<%# Container.DataItem("ISN_SLUGGMOT").ToString %>' />
                                            <input type="hidden" id="hdndead" runat="server" value='<%# Container.DataItem("ISN_DEAD").ToString %>' />
                                            <input type="hidden" id="hdnpus" runat="server" value='<%# Container.DataItem("ISC_PUS").ToString %>' />
                                            <input type="hidden" id="hdnrbc" runat="server" value='<%# Container.DataItem("ISC_RBC").ToString %>' />
                                            <input type="hidden" id="hdnnormal" runat="server" value='<%# Container.DataItem("ISN_NORMAL").ToString %>' />
                                            <input type="hidden" id="hdnabnormal" runat="server" value='<%# Container.DataItem("ISN_ABNORMAL").ToString %>' />
                                               <input type="hidden" id="hidSaved" runat="server" value='<%# Container.DataItem("Saved") %>' />
                                <input type="hidden" id="hidRemoved" runat="server" value='<%# Container.DataItem("Removed") %>' />
                                <input type="hidden" id="hidEdited" runat="server" value='<%# Container.DataItem("Edited") %>' />
                                        </td>
                                         <td  style='width: 3%' align="center">
                                <asp:ImageButton ImageUrl="../Img/Edit.png" Style="padding: 2px; cursor: pointer;margin-top:0px;"
                                    CommandName="EditItem" CssClass="NewButton" ID="imgEdit" data-item='<%# Container.DataItem("ISN_SLNO") %>' CommandArgument='<%# Container.DataItem("ISN_SLNO") %>'
                                    runat="server" ToolTip="Edit Item" />
                            </td>
                            <td style='width: 3%'  align="center">
                                <asp:ImageButton ImageUrl="../Img/Clear.png" Style="padding: 2px; cursor: pointer;margin-top:0px;"
                                    CommandName="DeleteItem" CssClass="NewButton" ID="imgDelete" CommandArgument='<%# Container.DataItem("ISN_SLNO") %>'
                                    runat="server" ToolTip="Delete Item" />
                            </td>
                                    </tr>
                                </ItemTemplate>
                                <FooterTemplate>
                                       
                                        <td style="width:10%" id="tdfootdate" runat="server">
                                            <input type="text" name="txtfootdate" placeholder="Date" id="txtfootdate" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="20" class="Mandatory" readonly=""/>
                                            <input type="hidden" id="hdnfooterdate" runat="server" />
                                        </td>
                                       
                                        <td style="width:10%">
                                             <input type="text" name="txtfootvolume" placeholder="Volume" id="txtfootvolume" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="20" />
                                             <input type="hidden" id="hdnfootervolume" runat="server" />
                                        </td>
                                        <td style="width:10%" runat="server">
                                            <select id="selfootviscosity" runat="server" style="width:80%;margin-bottom:10px">
                                                <option value=""></option>
                                                <option value="High">High</option>
                                                <option value="Moderate">Moderate</option>
                                                <option value="Normal" >Normal</option>
                                            </select>
                                             <input type="hidden" id="hdnfooterviscosity" runat="server" />
                                        </td>
                                        <td style="width:10%" runat="server">
                                          <input type="text" name="txtfootspermcount" placeholder="Total sperm count" id="txtfootspermcount" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="20" />
                                             <input type="hidden" id="hdnfooterspermcount" runat="server" />
                                        </td>
                                        <td style="width:10%" runat="server">
                                              <input type="text" name="txtfootactivemotile" placeholder="Active Motile" id="txtfootactivemotile" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="20" />
                                             <input type="hidden" id="hdnfooteractivemot" runat="server" />
                                        </td>
                                        <td style="width:10%" runat="server">
                                             <input type="text" name="txtfootsluggishmotile" placeholder="Sluggish Motile" id="txtfootsluggishmotile" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="20" />
                                             <input type="hidden" id="hdnfooterslugmot" runat="server" />
                                        </td>
                                        <td style="width:8%">
                                            <input type="text" name="txtfooterdead" placeholder="Dead" id="txtfooterdead" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="20" />
                                             <input type="hidden" id="hdnfootdead" runat="server" />
                                        </td>
                                          <td style='width: 5%'>
                                            <input type="text" name="txtfooterpus" placeholder="PUS" id="txtfooterpus" runat="server" autocomplete="off" spellcheck="false" style="width: 70%;" maxlength="20" />
                                               <input type="hidden" id="hdnfooterpus" runat="server" />
                                        </td>
                                         <td style='width: 5%'>
                                            <input type="text" name="txtfooterrbc" placeholder="RBC" id="txtfooterrbc" runat="server" autocomplete="off" spellcheck="false" style="width: 70%;" maxlength="20" />
                                              <input type="hidden" id="hdnfootrbc" runat="server" />
                                        </td>
                                       <td style="width:7%">
                                            <input type="text" name="txtfooternormal"  placeholder="Normal" id="txtfooternormal" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="10" onkeypress="return isNumber(event)" />
                                            <input type="hidden" id="hdnfootnormal" runat="server" />
                                        </td>
                                         <td style="width:7%">
                                            <input type="text" name="txtfooterabnormal" placeholder="Abnormal" id="txtfooterabnormal" runat="server" autocomplete="off" spellcheck="false" style="width: 80%;" maxlength="10" onkeypress="return isNumber(event)"/>
                                              <input type="hidden" id="hdnfootabnormal" runat="server" />
                                        </td>

                                        
                                        <td style='width: 3%;line-height:22px' align="center">
                                <input type="hidden" id="hdnfootslno" runat="server" />
                                <asp:ImageButton ImageUrl="../Img/OK.png" Style="padding: 2px"
                                    CommandName="AddRow" CssClass="NewButton" ID="imgAdd" runat="server" 
                                    ToolTip="Add Item" />
                            </td>
                            <td style='width: 3%;line-height:22px' align="center">
                                <asp:ImageButton ImageUrl="../Img/Clear.png" Style="padding: 2px; cursor: pointer;"
                                    CommandName="ClearItem" CssClass="NewButton" ID="imgclear"
                                    runat="server" ToolTip="Clear Item" />
                            </td>
                                    </tr>
                                </FooterTemplate>
                            </asp:Repeater>






                    </div>
                    </td>
                </tr>
                <tr>
                    <td>
                        
                       
                    </td>
                </tr>
                <tr>
                    <td style="width:100%;">
                         <div id="divHyster" class="LGBorder  LGShadow" style="width:100%;color:Black;padding-left:0px !important;line-height:12px !important;background-color:rgb(240,240,240)">
                          <table style="width:100%">
                                    <tr>
                                    <td style="width:53%;">
                                    	<textarea id="txtremarks" maxlength="400" cols="20" name="S2" rows="1" runat="server" style=" width:85%;height:100px;"></textarea>
                                </td>
                                        
                                        <td style="width:18%"><select id="selmorphology" runat="server" name="D7" class="abnormal" style="width:90%;">
                                            <option value=""></option>
                           <option value="Normal">Normal</option>
                           <option  value="Abnormal">Abnormal</option>
                            </select>
                               </td>
                               <td style="width:50%;" >
                                   <input id="txtmorphoabnormal" runat="server" style="width:80%;margin-bottom:0px;display:none" maxlength="30" />
                               </td>
                                        </tr> 
                             </table>
                             </div>
                               </td>
                           </tr>
                       
            </table>
            
        </div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <div style="text-align: right; float: right; margin-bottom: 16px">
            
            <button id="btnPrint" runat="server" class="NewButton" style="font-weight: normal;width:100px;display:none;">
            Print</button>
        <asp:Button ID="btSave" runat="server"  CssClass="NewButton" Text="Save & Continue [Alt+S]" Style="margin-right: 40px"
                UseSubmitBehavior="false" />
    </div>
  
        </div>
    </form>
</body>
</html>
