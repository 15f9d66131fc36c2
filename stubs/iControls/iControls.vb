' Stand-in for the iControls web controls: plain WebControls that render working HTML and post back.
Namespace iControls
End Namespace
