<%@ Page Language="C#" Inherits="BrisaTec.DefineVariableByCrossQuestions" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"></head><body style="font:12px sans-serif"></body></html>
