<%@ WebService Class="wd01vs.AmazonRssFeed2" %>
