' Stand-in for WW.License.dll, the licence assembly of the commercial DWG/DXF library. The program
' calls nothing in it: its start and its installer only check that the file stands beside the
' program, so this assembly holds no members.
