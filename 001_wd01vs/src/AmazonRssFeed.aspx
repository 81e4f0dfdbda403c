<%@ Page Inherits="wd01vs.AmazonRssFeed" AutoEventWireup="false" %>
