Imports System.IO.Ports
