<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Risk_Assessment_Help" %>
<html><head><title>Risk assessment help</title></head>
<body>
<h3>Risk assessment</h3>
<p>Rate the hazard on two scales on the Risk Assessment tab:</p>
<ul>
<li><b>Consequence</b>: how bad the outcome would be if the hazard caused an incident.</li>
<li><b>Likelihood</b>: how likely it is that the hazard causes that outcome.</li>
</ul>
<p>The pair is looked up in the risk analysis matrix, which gives the <b>level of risk</b>. The level of risk
decides which contact slots must sign the hazard off and which contacts are mailed when it is opened and closed;
choosing a consequence or likelihood ticks those notifications on the Contacts tab.</p>
<p>Then record the controls required, working down the hierarchy of control: elimination, substitution,
engineering controls, administrative controls and, last, personal protective equipment.</p>
<input type="button" value="Close" onclick="window.close();" />
</body></html>
